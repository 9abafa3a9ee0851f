// Stand-in for one curve intersection: a point (or an overlap) with its parameters on both curves.
namespace Rhino.Geometry.Intersect
{
  public class IntersectionEvent
  {
    internal IntersectionEvent() { }
    public bool IsPoint => !IsOverlap;
    public bool IsOverlap { get; internal set; }
    public Point3d PointA { get; internal set; }
    public Point3d PointA2 { get; internal set; }
    public Point3d PointB { get; internal set; }
    public Point3d PointB2 { get; internal set; }
    public double ParameterA { get; internal set; }
    public double ParameterB { get; internal set; }
    public Interval OverlapA { get; internal set; }
    public Interval OverlapB { get; internal set; }
    /// <summary>The surface parameters of a curve-surface (or curve-plane) event, kept in OverlapB.</summary>
    public void SurfacePointParameter(out double u, out double v) { u = OverlapB.T0; v = OverlapB.T1; }
  }
}
