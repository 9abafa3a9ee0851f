// Stand-in for the host's layer.
using System;
using System.Drawing;

namespace Rhino.DocObjects
{
  public class Layer : ModelComponent
  {
    public Layer() { Id = Guid.NewGuid(); Color = Color.Black; IsVisible = true; Index = -1; }
    public static Layer GetDefaultLayerProperties() { return new Layer(); }
    public override ModelComponentType ComponentType => ModelComponentType.Layer;
    internal Layer ShallowCopy() { return (Layer)MemberwiseClone(); }
    public string FullPath
    {
      get
      {
        var parent = ParentLayerId == Guid.Empty ? null : Document?.Layers.FindId(ParentLayerId);
        return parent == null ? Name : parent.FullPath + "::" + Name;
      }
    }
    public Guid ParentLayerId { get; set; }
    /// <summary>The top layer of a reference model's layers: a reference layer whose parent is not one.</summary>
    public bool IsReferenceParentLayer => IsReference && (ParentLayerId == Guid.Empty || Document?.Layers.FindId(ParentLayerId)?.IsReference != true);
    public Color Color { get; set; }
    public Color PlotColor { get; set; }
    public bool IsVisible { get; set; }
    readonly System.Collections.Generic.Dictionary<Guid, bool> m_viewport_visible = new System.Collections.Generic.Dictionary<Guid, bool>();
    public bool PerViewportIsVisible(Guid viewportId) { return m_viewport_visible.TryGetValue(viewportId, out var v) ? v : IsVisible; }
    public void SetPerViewportVisible(Guid viewportId, bool visible) { m_viewport_visible[viewportId] = visible; }
    public void DeletePerViewportVisible(Guid viewportId) { m_viewport_visible.Remove(viewportId); }
    public new bool IsLocked { get; set; }
    public bool IsExpanded { get; set; }
    public int LinetypeIndex { get; set; } = -1;
    public int RenderMaterialIndex { get; set; } = -1;
    public double PlotWeight { get; set; }
    /// <summary>
    /// This stub only reports whether the layer has a document and writes nothing back, unlike the
    /// host, which commits the changed settings to the document's layer table.
    /// </summary>
    public bool CommitChanges() { return Document != null; }
    public int SectionStyleIndex { get; set; } = -1;
    /// <summary>
    /// Here the sort order is just Index, unlike the host, which keeps a separate sorted layer
    /// order that can differ from the index.
    /// </summary>
    public int SortIndex => Index;
    /// <summary>Visibility the layer returns to when its parent is turned back on.</summary>
    public bool PersistentVisibility { get; set; } = true;
    public bool ModelPersistentVisibility { get; set; } = true;
    public bool ModelIsVisible { get; set; } = true;
    public bool PerViewportIsVisibleInNewDetails { get; set; } = true;
    bool m_persistent_locking;
    public bool GetPersistentLocking() { return m_persistent_locking; }
    public void SetPersistentLocking(bool persistentLocking) { m_persistent_locking = persistentLocking; }
    SectionStyle m_custom_section_style;
    public SectionStyle GetCustomSectionStyle() { return m_custom_section_style?.Duplicate(); }
    public void SetCustomSectionStyle(SectionStyle sectionStyle) { m_custom_section_style = sectionStyle?.Duplicate(); }
    public void RemoveCustomSectionStyle() { m_custom_section_style = null; }
    /// <summary>Copies the settings (not the name, id or index) of another layer.</summary>
    public void CopyAttributesFrom(Layer otherLayer)
    {
      if (otherLayer == null) return;
      Color = otherLayer.Color; PlotColor = otherLayer.PlotColor; IsVisible = otherLayer.IsVisible; IsLocked = otherLayer.IsLocked;
      IsExpanded = otherLayer.IsExpanded; LinetypeIndex = otherLayer.LinetypeIndex; RenderMaterialIndex = otherLayer.RenderMaterialIndex;
      PlotWeight = otherLayer.PlotWeight; SectionStyleIndex = otherLayer.SectionStyleIndex; ParentLayerId = otherLayer.ParentLayerId;
      m_custom_section_style = otherLayer.m_custom_section_style?.Duplicate();
    }
    /// <summary>The direct children of the layer in its document, or null when it has none.</summary>
    public Layer[] GetChildren()
    {
      if (Document == null) return null;
      var children = System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Where(Document.Layers, l => !l.IsDeleted && l.ParentLayerId == Id));
      return children.Length == 0 ? null : children;
    }
    public Layer ParentLayer(bool rootLevelParent)
    {
      if (Document == null || ParentLayerId == Guid.Empty) return null;
      var parent = Document.Layers.FindId(ParentLayerId);
      while (rootLevelParent && parent != null && parent.ParentLayerId != Guid.Empty) parent = Document.Layers.FindId(parent.ParentLayerId);
      return parent;
    }
    // Which clipping planes clip the object: all (no list), none (an empty inclusion list), or the listed ones (or all but them).
    System.Guid[] m_clip_ids;
    bool m_clip_is_exclusion;
    public void SetClipParticipationForAll() { m_clip_ids = null; m_clip_is_exclusion = false; }
    public void SetClipParticipationForNone() { m_clip_ids = new System.Guid[0]; m_clip_is_exclusion = false; }
    public void SetClipParticipationList(System.Collections.Generic.IEnumerable<System.Guid> clippingPlaneIds) { SetClipParticipationList(clippingPlaneIds, false); }
    public void SetClipParticipationList(System.Collections.Generic.IEnumerable<System.Guid> clippingPlaneIds, bool isExclusionList)
    {
      m_clip_ids = clippingPlaneIds == null ? null : System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Distinct(clippingPlaneIds));
      m_clip_is_exclusion = m_clip_ids != null && isExclusionList;
    }
    /// <summary>The listed clipping planes; null when all clip the object.</summary>
    public System.Guid[] ClipParticipationList(out bool isExclusionList)
    {
      isExclusionList = m_clip_is_exclusion;
      return m_clip_ids == null ? null : (System.Guid[])m_clip_ids.Clone();
    }
    public override string ToString() { return FullPath; }
  }
}
