// Stand-in for the host's ways of getting a line.
namespace Rhino.Input.Custom
{
  public enum GetLineMode
  {
    TwoPoint = 0,
    SurfaceNormal = 1,
    Angled = 2,
    Vertical = 3,
    FourPoint = 4,
    Bisector = 5,
    Perpendicular = 6,
    Tangent = 7,
    CurveEnd = 8,
    CPlaneNormalVector = 9
  }
}
