// Stand-in for the host's side of a curve evaluation at a kink or domain end.
namespace Rhino.Geometry
{
  public enum CurveEvaluationSide
  {
    Default = 0,
    Below = -1,
    Above = 1
  }
}
