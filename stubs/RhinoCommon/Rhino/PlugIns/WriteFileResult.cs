// Stand-in for the CAD host's file-writing results.
namespace Rhino.PlugIns
{
  public enum WriteFileResult
  {
    Cancel = -1,
    Cancelled = Cancel,
    Failure = 0,
    Success = 1
  }
}
