/*
 * Hidden command that opens the detailed mesh properties dialog for the current document,
 * semi-modally over the main window.
 */
using Eto.Forms;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.DialogPanels;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestMeshDialog : Rhino.Commands.Command
  {
    public override string EnglishName => "TestMeshDialog";

    protected override Result RunCommand(Rhino.RhinoDoc doc, RunMode mode)
    {
      var dialog = new DetailedMeshPropertiesDialog(doc);
      // The dialog's own result is not used, and the command reports success either way.
      dialog.ShowSemiModal<Result>(doc, RhinoEtoApp.MainWindow);

      return Result.Success;
    }
  }
}
