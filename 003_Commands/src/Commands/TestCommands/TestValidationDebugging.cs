/*
 * Toggles the plug-in's persistent "ValidationDebuggingEnabled" setting each time it runs and
 * reports the new state. The setting defaults to false, so the first run turns it on.
 */
using Rhino;
using Rhino.Commands;
using Rhino.PlugIns;
using Rhino.Input.Custom;
using Commands;
using Rhino.Input;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestValidationDebugging : Command
  {
    public override string EnglishName
    {
      get { return "TestValidationDebugging"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var enable = !PlugIn.Settings.GetBool("ValidationDebuggingEnabled", false);
      if (enable)
        RhinoApp.WriteLine("Validation debugging enabled");
      else
        RhinoApp.WriteLine("Validation debugging disabled");
      PlugIn.Settings.SetBool("ValidationDebuggingEnabled", enable);
      return Result.Success;
    }
  }
}
