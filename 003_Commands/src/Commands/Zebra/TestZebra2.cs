/*
 * Hidden test command that opens a Zebra2Dialog semi-modally over the main window and returns
 * Success whatever the dialog's result.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.UI.Controls;

#pragma warning disable 612

namespace Commands.Commands.Zebra
{
  [CommandStyle(Rhino.Commands.Style.Hidden)]
  public class TestZebra2 : Rhino.Commands.Command
  {
    public override string EnglishName => "TestZebra2";

    protected override Result RunCommand(RhinoDoc doc, RunMode runMode)
    {
      Dialog<Result> dlg = new Zebra2Dialog(doc);
      dlg.ShowSemiModal(doc, RhinoEtoApp.MainWindow);
      return Result.Success;
    }
  }
}
