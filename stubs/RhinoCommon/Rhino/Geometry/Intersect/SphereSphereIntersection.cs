// Stand-in for the host's sphere and sphere intersection answers.
namespace Rhino.Geometry.Intersect
{
  public enum SphereSphereIntersection
  {
    None = 0,
    Point = 1,
    Circle = 2,
    Overlap = 3
  }
}
