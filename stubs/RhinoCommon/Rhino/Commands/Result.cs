// Stand-in for the CAD host's command results.
namespace Rhino.Commands
{
  public enum Result
  {
    Success = 0,
    Cancel = 1,
    Nothing = 2,
    Failure = 3,
    UnknownCommand = 4,
    CancelModelessDialog = 5,
    CancelModalDialog = CancelModelessDialog,
    ExitRhino = 0x0fffffff
  }
}
