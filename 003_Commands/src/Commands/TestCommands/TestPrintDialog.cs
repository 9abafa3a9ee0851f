/*
 * Keeps the most recently constructed command instance in a static field. When the command runs,
 * it builds a print dialog object for the active document from the command's persistent settings,
 * then reports success.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Display;
using Rhino.Input;
using Rhino.UI;
using Rhino.FileIO;
using Rhino.Runtime;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Input.Custom;
using Rhino.UI.Forms;
using System.IO.Compression;
using Eto.Forms;
using Rhino.Render;
using Rhino.UI.Controls;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestPrintDialog : Rhino.Commands.Command
  {
    static TestPrintDialog _instance;
    public TestPrintDialog()
    {
      // Each new instance overwrites the static field, so Instance returns the last instance
      // created, or null if none has been created.
      _instance = this;
    }

    ///<summary>The only instance of the TestPrintDialog command.</summary>
    public static TestPrintDialog Instance
    {
      get { return _instance; }
    }

    public override string EnglishName
    {
      get { return "TestPrintDialog"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // The dialog is tied to the document through its runtime serial number.
      var dial = new Rhino.UI.Forms.PrintDialogUi(doc.RuntimeSerialNumber, Settings);


      return Result.Success;
    }


  }
}
