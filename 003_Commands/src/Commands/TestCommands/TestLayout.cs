/*
 * Hidden command that opens a new-layout dialog modally over the main window, seeding its view
 * model with the document's current count of page views, and always reports success.
 */
#pragma warning disable CA1416
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.DialogPanels;
using Commands.UI;
using Commands.ViewModels;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestLayout: Command
  {
    public override string EnglishName => "TestLayout";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      NewLayoutDialog dlg = new NewLayoutDialog(false)
      {
        DataContext = new NewLayoutViewModel(doc.Views.GetPageViews().Length)
      };
      dlg.ShowModal(RhinoEtoApp.MainWindow);
      return Result.Success;
    }
  }
}
