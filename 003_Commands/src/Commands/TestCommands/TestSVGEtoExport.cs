/*
 * Exports a view capture to SVG. The user first picks an output path, then sets up capture
 * settings in the print-style export dialog, and ViewCapture.CaptureToSvg produces the XML
 * document that is saved to that path. Cancelling at any step, or getting no capture settings or
 * document, returns Cancel without writing a file.
 */
using Eto.Drawing;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Rhino.Display;
using Rhino.Commands;
using Rhino.PlugIns;
using Rhino.Input.Custom;
using Commands;
using Rhino.Input;
using Rhino.UI.Controls;
using Rhino.UI.Forms;

namespace Commands.Commands.TestCommands
{
  [CommandStyle(Style.Hidden)]
  public class TestSVGEtoExport : Rhino.Commands.Command
  {
    /// <summary>
    /// Set to the last constructed instance so the static Instance property can return it.
    /// </summary>
    static TestSVGEtoExport _instance;

    public TestSVGEtoExport()
    {
      _instance = this;
    }

    public static TestSVGEtoExport Instance
    {
      get { return _instance; }
    }

    public override string EnglishName { get { return "TestSVGEtoExport"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var dlg = new SaveFileDialog
      {
        CheckFileExists = false,
        Title = Localization.LocalizeString("Export PDF", 1582)
      };
      dlg.Filters.Add(new FileFilter(Localization.LocalizeString("Export", 924), new[] { Localization.LocalizeString("*.svg", 1034) }));
      dlg.CurrentFilter = dlg.Filters[0];
      DialogResult result = dlg.ShowDialog(RhinoEtoApp.MainWindow);
      if (result != DialogResult.Ok)
        return Result.Cancel;
      // The export dialog starts from this command's persistent Settings and returns null when the
      // user dismisses it.
      var settings = PrintDialogUi.EtoExportSvg(doc.RuntimeSerialNumber, base.Settings);
      if (settings == null)
        return Result.Cancel;
      var xmlDoc = ViewCapture.CaptureToSvg(settings);
      if (xmlDoc == null)
        return Result.Cancel;
      xmlDoc.Save(dlg.FileName);
      return Result.Success;
    }
  }
}
