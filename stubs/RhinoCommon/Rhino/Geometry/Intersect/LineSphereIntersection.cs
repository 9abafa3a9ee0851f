// Stand-in for the host's line and sphere intersection answers.
namespace Rhino.Geometry.Intersect
{
  public enum LineSphereIntersection
  {
    None = 0,
    Single = 1,
    Multiple = 2
  }
}
