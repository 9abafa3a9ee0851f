// Stand-in for the host's u, v and normal direction arrows of a surface at a parameter.
namespace Rhino.Display
{
  public class SurfaceDirectionIndicators
  {
    public SurfaceDirectionIndicators(Geometry.Surface surface, Geometry.Point2d uv) { Surface = surface; Parameter = uv; }
    public Geometry.Surface Surface { get; }
    public Geometry.Point2d Parameter { get; }
    public bool IsValid => Surface != null && Parameter.IsValid;
  }
}
