// Stand-in for the host's blend continuity enumeration.
namespace Rhino.Geometry
{
  public enum BlendContinuity
  {
    Position = 0,
    Tangency = 1,
    Curvature = 2,
  }
}
