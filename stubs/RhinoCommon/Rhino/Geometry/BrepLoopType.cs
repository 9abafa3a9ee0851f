// Stand-in for the host's brep loop kinds.
namespace Rhino.Geometry
{
  public enum BrepLoopType
  {
    Unknown = 0,
    Outer = 1,
    Inner = 2,
    Slit = 3,
    CurveOnSurface = 4,
    PointOnSurface = 5
  }
}
