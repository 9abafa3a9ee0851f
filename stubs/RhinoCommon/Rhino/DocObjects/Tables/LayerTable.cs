// Stand-in for the host's layer table, kept in memory; index 0 is "Default".
using System;
using System.Collections;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  public class LayerTable : IEnumerable<Layer>
  {
    readonly List<Layer> m_layers = new List<Layer>();
    readonly RhinoDoc m_doc;
    internal LayerTable(RhinoDoc doc)
    {
      m_doc = doc;
      Add(new Layer { Name = "Default" });
    }
    public RhinoDoc Document => m_doc;
    public int Count => m_layers.Count;
    public int ActiveCount => m_layers.Count(l => !l.IsDeleted);
    public Layer this[int index] => m_layers[index];
    public int CurrentLayerIndex { get; private set; }
    public Layer CurrentLayer => m_layers[CurrentLayerIndex];
    public bool SetCurrentLayerIndex(int layerIndex, bool quiet)
    {
      if (layerIndex < 0 || layerIndex >= m_layers.Count || m_layers[layerIndex].IsDeleted) return false;
      CurrentLayerIndex = layerIndex;
      return true;
    }
    public int Add(Layer layer)
    {
      if (layer == null || string.IsNullOrEmpty(layer.Name)) return -1;
      if (m_layers.Any(l => !l.IsDeleted && l.ParentLayerId == layer.ParentLayerId && string.Equals(l.Name, layer.Name, StringComparison.OrdinalIgnoreCase))) return -1;
      // Only the settings listed below are taken from the given layer, and anything else it
      // carries is not added here. The host adds the layer with all of its settings.
      var copy = new Layer
      {
        Id = layer.Id == Guid.Empty ? Guid.NewGuid() : layer.Id, Name = layer.Name, ParentLayerId = layer.ParentLayerId, Color = layer.Color,
        IsVisible = layer.IsVisible, IsLocked = layer.IsLocked, LinetypeIndex = layer.LinetypeIndex, PlotWeight = layer.PlotWeight, PlotColor = layer.PlotColor
      };
      if (m_layers.Any(l => l.Id == copy.Id)) copy.Id = Guid.NewGuid();
      copy.Index = m_layers.Count; copy.Document = m_doc;
      m_layers.Add(copy);
      m_doc.RaiseLayerTableEvent(new LayerTableEventArgs(m_doc, LayerTableEventType.Added, copy.Index, null, copy));
      return copy.Index;
    }
    public int Add(string layerName, Color layerColor) { return Add(new Layer { Name = layerName, Color = layerColor }); }
    public int AddPath(string layerPath) { return AddPath(layerPath, Color.Black); }
    public int AddPath(string layerPath, Color layerColor)
    {
      var parts = layerPath.Split(new[] { "::" }, StringSplitOptions.None);
      Guid parent = Guid.Empty; int index = -1;
      foreach (var name in parts)
      {
        var existing = m_layers.FirstOrDefault(l => !l.IsDeleted && l.ParentLayerId == parent && string.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase));
        index = existing?.Index ?? Add(new Layer { Name = name, ParentLayerId = parent, Color = layerColor });
        if (index < 0) return -1;
        parent = m_layers[index].Id;
      }
      return index;
    }
    /// <summary>Layer selection in the layer list.</summary>
    readonly HashSet<int> m_selected = new HashSet<int>();
    public bool Select(IEnumerable<int> layerIndices, bool bDeselect)
    {
      if (bDeselect) m_selected.Clear();
      foreach (var i in layerIndices) if (FindIndex(i) != null) m_selected.Add(i);
      return true;
    }
    public bool GetSelected(out List<int> layerIndices) { layerIndices = m_selected.OrderBy(i => i).ToList(); return layerIndices.Count > 0; }
    public Layer FindIndex(int index) { return index >= 0 && index < m_layers.Count ? m_layers[index] : null; }
    public Layer FindId(Guid id) { return m_layers.FirstOrDefault(l => l.Id == id); }
    public Layer FindName(string layerName) { return m_layers.FirstOrDefault(l => !l.IsDeleted && string.Equals(l.Name, layerName, StringComparison.OrdinalIgnoreCase)); }
    public int FindByFullPath(string layerPath, int notFoundReturnValue)
    {
      var l = m_layers.FirstOrDefault(x => !x.IsDeleted && string.Equals(x.FullPath, layerPath, StringComparison.OrdinalIgnoreCase));
      return l?.Index ?? notFoundReturnValue;
    }
    public bool Delete(int layerIndex, bool quiet)
    {
      if (layerIndex == CurrentLayerIndex || FindIndex(layerIndex) == null) return false;
      if (m_doc.Objects.Any(o => o.Attributes.LayerIndex == layerIndex)) return false;
      m_layers[layerIndex].IsDeleted = true;
      m_layers[layerIndex].DeletedName = m_layers[layerIndex].Name;
      m_doc.RaiseLayerTableEvent(new LayerTableEventArgs(m_doc, LayerTableEventType.Deleted, layerIndex, m_layers[layerIndex], m_layers[layerIndex]));
      return true;
    }
    /// <summary>Deletes the layers it can and gives how many were deleted.</summary>
    public int Delete(IEnumerable<int> layerIndices, bool quiet) { return layerIndices.ToArray().Count(i => Delete(i, quiet)); }
    public bool Undelete(int layerIndex)
    {
      var l = FindIndex(layerIndex);
      if (l == null || !l.IsDeleted) return false;
      l.IsDeleted = false;
      m_doc.RaiseLayerTableEvent(new LayerTableEventArgs(m_doc, LayerTableEventType.Undeleted, layerIndex, l, l));
      return true;
    }
    public bool Modify(Layer newSettings, Guid layerId, bool quiet) { var l = FindId(layerId); return l != null && Modify(newSettings, l.Index, quiet); }
    public bool Modify(Layer newSettings, int layerIndex, bool quiet)
    {
      var l = FindIndex(layerIndex);
      if (l == null) return false;
      var old = l.ShallowCopy();
      if (!string.IsNullOrEmpty(newSettings.Name)) l.Name = newSettings.Name;
      // PlotColor, and any setting not listed in these two lines, keeps its old value here. The
      // host applies all of newSettings to the layer.
      l.Color = newSettings.Color; l.IsVisible = newSettings.IsVisible; l.IsLocked = newSettings.IsLocked;
      l.ParentLayerId = newSettings.ParentLayerId; l.LinetypeIndex = newSettings.LinetypeIndex; l.PlotWeight = newSettings.PlotWeight;
      m_doc.RaiseLayerTableEvent(new LayerTableEventArgs(m_doc, LayerTableEventType.Modified, layerIndex, old, l));
      return true;
    }
    public IEnumerator<Layer> GetEnumerator() { return m_layers.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
