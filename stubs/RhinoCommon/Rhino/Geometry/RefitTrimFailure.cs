// Stand-in for the host's reason a trimmed face's edge could not be refit.
namespace Rhino.Geometry
{
  public enum RefitTrimFailure
  {
    None = 0,
    MultipleLoops,
    EdgeDoesNotSpanSurface,
    EdgeExtendsBeyondSurface,
    OtherEdgesInvalid,
    SplitFailed,
  }
}
