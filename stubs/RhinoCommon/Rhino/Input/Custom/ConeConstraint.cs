// Stand-in for the host's constraint on a picked cone's axis.
namespace Rhino.Input.Custom
{
  public enum ConeConstraint { None = 0, Vertical = 1, AroundCurve = 2 }
}
