/*
 * Asks RhinoFileWatcherDebugging to dump its status and always returns Success.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Input;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestFileWatcherStatus : Command
  {
    public override string EnglishName => nameof(TestFileWatcherStatus);

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      RhinoFileWatcherDebugging.DumpStatus();
      return Result.Success;
    }
  }
}
