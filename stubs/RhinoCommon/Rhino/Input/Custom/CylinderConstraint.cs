// Stand-in for the host's constraint on a picked cylinder's axis.
namespace Rhino.Input.Custom
{
  public enum CylinderConstraint { None = 0, Vertical = 1, AroundCurve = 2 }
}
