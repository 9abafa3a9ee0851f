/*
 * Exports application options to a file through a native call, as a hidden command. Interactive
 * runs pick the file with a save dialog; scripted runs read a file name from the command line. The
 * file filter and default extension come from OptionsImportCommand. The native return code becomes
 * the command result, with a warning shown in the same way the file name was obtained.
 */
#pragma warning disable 1591
using System;
using System.IO;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands
{
  [CommandStyle(Style.Hidden)]
  public class OldOptionsExportCommand : Rhino.Commands.Command
  {
    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("OldOptionsExport");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      bool bGUI = (mode == RunMode.Interactive);
      string filename;

      if (bGUI)
      {
        var save_As = new SaveFileDialog();
        save_As.Title = Rhino.UI.Localization.LocalizeString("Export", 1718);
        save_As.Filters.Add(new FileFilter(OptionsImportCommand.FileDescription, OptionsImportCommand.FileExtension));
        DialogResult rc = save_As.ShowDialog(RhinoEtoApp.MainWindow);
        if (rc != DialogResult.Ok)
          return Result.Cancel;
        // Spaces and double quotes are trimmed so that a quoted path still resolves to the bare
        // file name.
        filename = save_As.FileName.Trim(new char[] { ' ', '"' });
      }
      else
      {
        GetString gs = new GetString();
        gs.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Options file name", 1719));
        gs.Get();
        if (gs.CommandResult() != Result.Success)
          return gs.CommandResult();
        filename = gs.StringResult().Trim(new char[] { ' ', '"' });
      }

      if (string.IsNullOrEmpty(filename))
      {
        return Result.Nothing;
      }

      // A name without an extension gets the options extension; a name that already has one keeps
      // it as typed.
      if (!Path.HasExtension(filename))
        filename = Path.ChangeExtension(filename, OptionsImportCommand.FileExtension);

      // A zero return code becomes Result.Success when cast below; any other code is reported as a
      // failure and returned as the result.
      int rc_export = UnsafeNativeMethods.OptionsManager_Export(filename, bGUI);
      if (rc_export != 0)
      {
        string sMsg = Rhino.UI.Localization.LocalizeString("Unable to export options.", 1720);
        if ( bGUI)
        {
          MessageBox.Show(RhinoEtoApp.MainWindow, sMsg, EnglishName, MessageBoxType.Warning);
          return (Result)rc_export;
        }

        RhinoApp.WriteLine(sMsg);
      }
      return (Result)rc_export;
    }
  }
}
#pragma warning restore 1591
