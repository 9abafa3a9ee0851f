/*
 * Hidden command that tries two ways of picking a print width. The first uses the Dialogs helper,
 * and its result is always echoed to the command line. The second builds the dialog directly, and
 * its width is echoed only when ShowModal returns true.
 */
#pragma warning disable CA1416
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Forms;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestPrintWidthDialog : Command
  {
    public TestPrintWidthDialog()
    {
      // The static Instance points at the most recently constructed command.
      Instance = this;
    }

    public static TestPrintWidthDialog Instance { get; private set; }

    public override string EnglishName => "TestPrintWidthDialog";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var width1 = Dialogs.ShowPrintWidths("Test", "Me", 5.0);
      RhinoApp.WriteLine(width1.ToString());

      PrintWidthDialog dlg = new PrintWidthDialog(null, null, -5.0);
      if (dlg.ShowModal(RhinoEtoApp.MainWindow))
      {
        RhinoApp.WriteLine(dlg.SelectedWidth.ToString());
      }

      return Result.Success;
    }
  }
}
