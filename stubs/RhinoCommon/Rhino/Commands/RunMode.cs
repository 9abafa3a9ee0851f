// Stand-in for the CAD host's command run modes: a name typed with a leading '-' runs scripted.
namespace Rhino.Commands
{
  public enum RunMode
  {
    Interactive = 0,
    Scripted = 1
  }
}
