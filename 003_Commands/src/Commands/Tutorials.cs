/*
 * Opens the tutorials panel by its id and always reports success, without prompting or changing
 * the document.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.DialogPanels;

namespace Commands.Commands
{
  public class Tutorials : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("Tutorials");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      Panels.OpenPanel(TutorialsPanel.Id);
      return Result.Success;
    }
  }
}
