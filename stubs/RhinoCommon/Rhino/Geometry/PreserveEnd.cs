// Stand-in for the host's choice of curve ends kept fixed when a curve is matched to another.
namespace Rhino.Geometry
{
  public enum PreserveEnd
  {
    None = 0,
    StartPoint = 1,
    EndPoint = 2,
    BothEnds = 3,
  }
}
