// Stand-in for the host's Rhino.Runtime.RhinoAccounts.ProgressState: steps of an account sign-in.
namespace Rhino.Runtime.RhinoAccounts
{
  public enum ProgressState
  {
    AwaitingUser,
    Other
  }
}
