// Stand-in for the host's point containment answers.
namespace Rhino.Geometry
{
  public enum PointContainment
  {
    Unset = 0,
    Inside = 1,
    Outside = 2,
    Coincident = 3
  }
}
