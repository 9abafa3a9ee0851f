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
    public string FullPath
    {
      get
      {
        var parent = ParentLayerId == Guid.Empty ? null : Document?.Layers.FindId(ParentLayerId);
        return parent == null ? Name : parent.FullPath + "::" + Name;
      }
    }
    public Guid ParentLayerId { get; set; }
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
    public bool CommitChanges() { return Document != null; }
    public override string ToString() { return FullPath; }
  }
}
