/*
 * Hidden command that opens the PDF export dialog for the given document, passing this command's
 * settings, and reports success whatever the user does in it.
 */
#pragma warning disable CA1416
using Rhino;
using Rhino.Commands;
using Rhino.UI.Forms;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestPDFExport: Command
  {
    private static TestPDFExport _instance;

    public TestPDFExport()
    {
      // Instance returns the most recently constructed object.
      _instance = this;
    }

    ///<summary>The only instance of the TestPDFExport command.</summary>
    public static TestPDFExport Instance => _instance;

    public override string EnglishName => "TestPDFExport";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      PrintDialogUi.EtoExportPdf(doc.RuntimeSerialNumber, Settings);
      return Result.Success;
    }
  }
}
