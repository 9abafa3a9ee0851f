// Stand-in for the host's named view: a name and a viewport description.
using System;

namespace Rhino.DocObjects
{
  public class ViewInfo : IDisposable
  {
    /// <summary>The view description holds nothing to release.</summary>
    public void Dispose() { }
    public ViewInfo() { Viewport = new ViewportInfo(); }
    public ViewInfo(Display.RhinoViewport rhinoViewport) { Viewport = new ViewportInfo(rhinoViewport); Name = rhinoViewport?.Name; if (rhinoViewport != null) SectionBehavior = rhinoViewport.SectionBehavior; }
    public ViewInfo(ViewInfo other) { Viewport = new ViewportInfo(other.Viewport); Name = other.Name; NamedViewId = other.NamedViewId; SectionBehavior = other.SectionBehavior; }
    /// <summary>How the view shows clipping planes.</summary>
    public ViewSectionBehavior SectionBehavior { get; set; }
    public string Name { get; set; }
    public ViewportInfo Viewport { get; set; }
    public Guid NamedViewId { get; internal set; } = Guid.NewGuid();
    public double FocalBlurDistance { get; set; }
    public string WallpaperFilename { get; set; }
  }
}
