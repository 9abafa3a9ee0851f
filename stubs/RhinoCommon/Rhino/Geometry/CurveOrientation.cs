// Stand-in for the host's closed-curve orientations.
namespace Rhino.Geometry
{
  public enum CurveOrientation
  {
    Undefined = 0,
    Clockwise = -1,
    CounterClockwise = 1
  }
}
