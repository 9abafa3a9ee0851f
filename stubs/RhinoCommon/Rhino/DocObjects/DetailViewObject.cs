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
    /// <summary>The model length shown by the page length, from the detail's scale.</summary>
    public bool TryGetModelLength(double pageLength, out double modelLength)
    {
      var ratio = DetailGeometry?.PageToModelRatio ?? 0;
      modelLength = ratio > 0 ? pageLength / ratio : 0;
      return ratio > 0;
    }
    public bool CommitViewportChanges() { return Viewport != null; }
    /// <summary>Model to page: scaled by the detail's page-to-model ratio (identity when it has none).</summary>
    public Rhino.Geometry.Transform WorldToPageTransform
    {
      get
      {
        var ratio = DetailGeometry?.PageToModelRatio ?? 0;
        return ratio > 0 ? Rhino.Geometry.Transform.Scale(Rhino.Geometry.Point3d.Origin, ratio) : Rhino.Geometry.Transform.Identity;
      }
    }
  }
}
