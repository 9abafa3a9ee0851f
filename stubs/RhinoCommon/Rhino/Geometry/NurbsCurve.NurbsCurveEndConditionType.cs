// Stand-in for the host's NURBS curve end condition kinds: how much of a curve end is kept or matched.
namespace Rhino.Geometry
{
  public partial class NurbsCurve
  {
    public enum NurbsCurveEndConditionType
    {
      None = 0,
      Position = 1,
      Tangency = 2,
      Curvature = 3,
    }
  }
}
