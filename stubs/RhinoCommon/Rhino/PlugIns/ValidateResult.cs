// Stand-in for the host's Rhino.PlugIns.ValidateResult: what a licence key check answers (Valid and OK are other names of Success).
namespace Rhino.PlugIns
{
  public enum ValidateResult
  {
    None = 0,
    Success = 1,
    Valid = Success,
    OK = Success,
    Invalid = 2,
    Error = 3,
    Expired = 4,
  }
}
