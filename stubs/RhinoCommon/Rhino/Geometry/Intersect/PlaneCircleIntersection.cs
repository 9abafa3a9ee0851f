// Stand-in for the host's plane and circle intersection answers.
namespace Rhino.Geometry.Intersect
{
  public enum PlaneCircleIntersection
  {
    None = 0,
    Tangent = 1,
    Secant = 2,
    Parallel = 3,
    Coincident = 4
  }
}
