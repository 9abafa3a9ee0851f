/*
 * Prints the document through PrintDialogCallback. An interactive run shows the print dialog,
 * passing the document's runtime serial number. Any other run mode goes through the scripted print
 * path instead.
 */
#pragma warning disable CA1806 // Do not ignore method results

using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.FileIO;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Commands.Commands;
using Rhino.UI.ViewModels;

namespace Commands.TestCommands {
  [CommandStyle(Style.ScriptRunner)]
  public class TestPrint : Rhino.Commands.Command
  {
    public override string EnglishName => "TestPrint";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (mode == RunMode.Interactive)
      {
        return PrintDialogCallback.ShowDialogAndPrint(doc.RuntimeSerialNumber, null);
      }

      return PrintDialogCallback.RunScriptedPrint(doc);
    }
  }
}
