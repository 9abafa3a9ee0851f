// Stand-in for the host's document manifest: finds any table component by id, name or index.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.DocObjects.Tables
{
  public sealed class ManifestTable : IEnumerable<ModelComponent>
  {
    readonly RhinoDoc m_doc;
    internal ManifestTable(RhinoDoc doc) { m_doc = doc; }
    public RhinoDoc Document => m_doc;

    IEnumerable<ModelComponent> All(ModelComponentType type)
    {
      switch (type)
      {
        case ModelComponentType.Layer: return m_doc.Layers;
        case ModelComponentType.LinePattern: return m_doc.Linetypes.m_items;
        case ModelComponentType.HatchPattern: return m_doc.HatchPatterns.m_items;
        case ModelComponentType.DimStyle: return m_doc.DimStyles.m_items;
        case ModelComponentType.Material: return m_doc.Materials.m_items;
        case ModelComponentType.InstanceDefinition: return m_doc.InstanceDefinitions.m_items;
        case ModelComponentType.SectionStyle: return m_doc.SectionStyles.m_items;
        case ModelComponentType.Group: return m_doc.Groups.m_items;
        case ModelComponentType.RenderLight: return m_doc.Lights;
        case ModelComponentType.ModelGeometry: return m_doc.Objects;
        default: return Enumerable.Empty<ModelComponent>();
      }
    }
    /// <summary>
    /// FindId without a type, Count and enumeration search only these kinds. Texture mappings,
    /// which GetModelComponentTypeFromGenericType still names, are never found in this stub, unlike
    /// the host's manifest, which lists them with the other components.
    /// </summary>
    static readonly ModelComponentType[] s_types =
    {
      ModelComponentType.Layer, ModelComponentType.LinePattern, ModelComponentType.HatchPattern, ModelComponentType.DimStyle,
      ModelComponentType.Material, ModelComponentType.InstanceDefinition, ModelComponentType.SectionStyle, ModelComponentType.Group,
      ModelComponentType.RenderLight, ModelComponentType.ModelGeometry
    };

    /// <summary>The component kind of the class (Layer, Linetype...); Unset for other classes.</summary>
    public static ModelComponentType GetModelComponentTypeFromGenericType<T>() where T : ModelComponent
    {
      var t = typeof(T);
      if (typeof(Layer).IsAssignableFrom(t)) return ModelComponentType.Layer;
      if (typeof(Linetype).IsAssignableFrom(t)) return ModelComponentType.LinePattern;
      if (typeof(HatchPattern).IsAssignableFrom(t)) return ModelComponentType.HatchPattern;
      if (typeof(DimensionStyle).IsAssignableFrom(t)) return ModelComponentType.DimStyle;
      if (typeof(Material).IsAssignableFrom(t)) return ModelComponentType.Material;
      if (typeof(Geometry.InstanceDefinitionGeometry).IsAssignableFrom(t)) return ModelComponentType.InstanceDefinition;
      if (typeof(SectionStyle).IsAssignableFrom(t)) return ModelComponentType.SectionStyle;
      if (typeof(Group).IsAssignableFrom(t)) return ModelComponentType.Group;
      if (typeof(Render.TextureMapping).IsAssignableFrom(t)) return ModelComponentType.TextureMapping;
      if (typeof(LightObject).IsAssignableFrom(t)) return ModelComponentType.RenderLight;
      if (typeof(RhinoObject).IsAssignableFrom(t)) return ModelComponentType.ModelGeometry;
      return ModelComponentType.Unset;
    }
    public ModelComponent FindId(Guid id)
    {
      foreach (var t in s_types) { var c = FindId(id, t); if (c != null) return c; }
      return null;
    }
    /// <summary>Model geometry includes the objects inside block definitions, as the host's manifest does.</summary>
    public ModelComponent FindId(Guid id, ModelComponentType type)
    {
      return All(type).FirstOrDefault(c => c.Id == id)
        ?? (type == ModelComponentType.ModelGeometry ? m_doc.InstanceDefinitions.m_items.SelectMany(d => d.m_objects).FirstOrDefault(c => c.Id == id && !c.IsDeleted) : null);
    }
    public ModelComponent FindIndex(int index, ModelComponentType type) { return All(type).FirstOrDefault(c => c.Index == index); }
    /// <summary>The live component of the type with the name (and, for layers, the parent).</summary>
    public ModelComponent FindName(string name, ModelComponentType type, Guid parent)
    {
      if (string.IsNullOrEmpty(name)) return null;
      return All(type).FirstOrDefault(c => !c.IsDeleted && string.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase)
        && (type != ModelComponentType.Layer || ((Layer)c).ParentLayerId == parent));
    }
    public int ActiveObjectCount(ModelComponentType type) { return All(type).Count(c => !c.IsDeleted); }
    public int Count => s_types.Sum(t => All(t).Count());

    public IEnumerator<ModelComponent> GetEnumerator() { return s_types.SelectMany(All).GetEnumerator(); }
    /// <summary>The components of one kind.</summary>
    public IEnumerator<ModelComponent> GetEnumerator(ModelComponentType type) { return All(type).ToList().GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
