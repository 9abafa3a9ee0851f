/*
 * Two script-runner commands that open the about dialog. About passes whether it was run in
 * scripted mode, while AboutRhino always passes true. Both report success without checking what
 * the dialog did.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using EtoForms = Eto.Forms;

namespace Commands.Commands
{
  [CommandStyle(Style.ScriptRunner)]
  public class AboutCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("About");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Rhino.UI.Dialogs.ShowAboutDialog(mode == RunMode.Scripted);
      return Result.Success;
    }
  }
  [CommandStyle(Style.ScriptRunner)]
  public class AboutRhinoCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("AboutRhino");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Rhino.UI.Dialogs.ShowAboutDialog(true);
      return Result.Success;
    }
  }

}
