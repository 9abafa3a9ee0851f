// Stand-in for the host's continuity kept at the other end of a curve matched to another.
namespace Rhino.Geometry
{
  public enum PreserveEnd
  {
    None = 0,
    Position = 1,
    Tangency = 2,
    Curvature = 3,
  }
}
