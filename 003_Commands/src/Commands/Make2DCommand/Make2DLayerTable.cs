using System;
using System.Collections.Generic;
using System.Drawing;
using Rhino;
using Rhino.DocObjects;

namespace Commands.Commands.Make2DCommand
{
  /// <summary>
  /// The output layers of a drawing: under the layer named in the options, one sublayer for each
  /// kind of output (visible and hidden curves, tangents, clipping plane intersections, scene
  /// silhouettes, annotations, dots, the view rectangle); with MaintainSourceLayers, one more level
  /// named after each source layer. Layers are made when first asked for.
  /// </summary>
  class Make2DLayerTable
  {
    readonly RhinoDoc m_doc;
    readonly Make2DProperties m_properties;
    readonly Dictionary<string, int> m_made = new Dictionary<string, int>();

    public Make2DLayerTable(RhinoDoc doc, Make2DProperties properties)
    {
      m_doc = doc;
      m_properties = properties;
    }

    public bool CreateHidden => m_properties.CreateHidden;
    public bool ShowTangents => m_properties.ShowTangents;
    public bool CreateSection => m_properties.CreateClippingPlaneIntersections;

    static string[] KindPath(HiddenLineCurveOutputType kind)
    {
      switch (kind)
      {
        case HiddenLineCurveOutputType.VisibleLine: return new[] { "Visible", "Curves" };
        case HiddenLineCurveOutputType.HiddenLine: return new[] { "Hidden", "Curves" };
        case HiddenLineCurveOutputType.VisibleTangent: return new[] { "Visible", "Tangents" };
        case HiddenLineCurveOutputType.HiddenTangent: return new[] { "Hidden", "Tangents" };
        case HiddenLineCurveOutputType.VisibleCutPlane: return new[] { "Visible", "Clipping plane intersections" };
        case HiddenLineCurveOutputType.HiddenCutPlane: return new[] { "Hidden", "Clipping plane intersections" };
        case HiddenLineCurveOutputType.VisibleSceneSilhouette: return new[] { "Visible", "Scene silhouettes" };
        case HiddenLineCurveOutputType.Point: return new[] { "Visible", "Points" };
        case HiddenLineCurveOutputType.Annotation: return new[] { "Annotations" };
        case HiddenLineCurveOutputType.Dot: return new[] { "Dots" };
        case HiddenLineCurveOutputType.Rectangle: return new[] { "ViewRectangle" };
        default: return null;
      }
    }

    /// <summary>The index of the layer for output of the kind drawn from the source layer; -1 for no output layer (the source layer is kept).</summary>
    public int GetLayerIndex(int sourceLayerIndex, HiddenLineCurveOutputType kind)
    {
      var path = KindPath(kind);
      if (path == null) return -1;
      var names = new List<string> { string.IsNullOrWhiteSpace(m_properties.LayerName) ? "Make2D" : m_properties.LayerName };
      names.AddRange(path);
      if (m_properties.OutputProperties == OutputProperties.MaintainSourceLayers && kind != HiddenLineCurveOutputType.Rectangle
        && sourceLayerIndex >= 0 && sourceLayerIndex < m_doc.Layers.Count)
        names.Add(m_doc.Layers[sourceLayerIndex].Name);
      int parent = -1;
      string key = string.Empty;
      for (int i = 0; i < names.Count; i++)
      {
        key += "::" + names[i];
        if (!m_made.TryGetValue(key, out int index))
        {
          var layer = new Layer { Name = names[i] };
          if (parent >= 0) layer.ParentLayerId = m_doc.Layers[parent].Id;
          // Hidden output reads as hidden: grey.
          if (names[i] == "Hidden") layer.Color = Color.Gray;
          index = m_doc.Layers.Add(layer);
          if (index < 0) return -1;
          m_made[key] = index;
        }
        parent = index;
      }
      return parent;
    }
  }
}
