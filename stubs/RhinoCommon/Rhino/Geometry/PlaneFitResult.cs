// Stand-in for the host's plane-fit results.
namespace Rhino.Geometry
{
  public enum PlaneFitResult
  {
    Success = 0,
    Inconclusive = 1,
    Failure = -1
  }
}
