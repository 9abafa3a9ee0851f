// Stand-in for the host's Rhino.Runtime.Mode: the kind of licence the host runs under.
namespace Rhino.Runtime
{
  public enum Mode
  {
    Evaluation,
    Beta,
  }
}
