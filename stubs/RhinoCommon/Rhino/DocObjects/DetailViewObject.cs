// Stand-in for the host's layout detail object: its geometry and the viewport it shows.
namespace Rhino.DocObjects
{
  public class DetailViewObject : RhinoObject
  {
    internal DetailViewObject(Display.RhinoViewport viewport) { Viewport = viewport; }
    public Geometry.DetailView DetailGeometry => m_geometry as Geometry.DetailView;
    public Display.RhinoViewport Viewport { get; }
    public bool IsActive { get; internal set; }
    public string DescriptiveTitle => Viewport?.Name ?? Name;
    public bool CommitViewportChanges() { return Viewport != null; }
  }
}
