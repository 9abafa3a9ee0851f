/*
 * Flips the host's daily-build download flag and writes the new state to the command line, so each
 * run reverses the previous one.
 */
namespace Commands.Commands.TestCommands
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestEnableDailyBuilds : Rhino.Commands.Command
  {
    public override string EnglishName => "TestEnableDailyBuilds";

    protected override Rhino.Commands.Result RunCommand(Rhino.RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      Rhino.Runtime.HostUtils.DailyBuildDownloadsEnabled = !Rhino.Runtime.HostUtils.DailyBuildDownloadsEnabled;
      Rhino.RhinoApp.WriteLine(Rhino.Runtime.HostUtils.DailyBuildDownloadsEnabled
        ? "Daily build downloads enabled."
        : "Daily build downloads disabled.");
      return Rhino.Commands.Result.Success;
    }
  }
}
