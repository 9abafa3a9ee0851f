// Stand-in for the host's curve offset corner style enumeration.
namespace Rhino.Geometry
{
  public enum CurveOffsetCornerStyle
  {
    None = 0,
    Sharp = 1,
    Round = 2,
    Smooth = 3,
    Chamfer = 4,
  }
}
