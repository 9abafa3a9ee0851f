/*
 * Imports one layout page from another .3dm file into the document. Interactive runs hand the work
 * to LayoutImportDialog. Scripted runs prompt for a file name, or offer Browse to open a file
 * dialog, repeating until an existing file is given. They then read the file's page views, ask for
 * a 1-based page number and import that page by its viewport id and name. Around the prompts and
 * the import, the MissingFontWarning flag under the Warnings settings is switched off, and the
 * finally block restores it to its prior value.
 */
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.PlugIns;
using Rhino.Commands;
using static Rhino.UI.Localization;
using System;
using System.IO;
using Eto.Forms;
using Rhino;
using Rhino.UI;
using Rhino.UI.DialogPanels;

namespace Commands.Commands.Layouts
{
  /// <summary>
  /// Represents the Rhino Layouts Import command
  /// </summary>
  public sealed class LayoutsImportCommand : Rhino.Commands.Command
  {
    public override string EnglishName => LOC.COMMANDNAME("ImportLayout");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (doc == null)
        return Result.Failure;

      if (mode == RunMode.Interactive)
      {
        // Success is returned without checking anything about the dialog's outcome.
        var _ = new LayoutImportDialog(doc);
        return Result.Success;
      }

      // The current MissingFontWarning value is kept so the finally block can restore it, and the
      // warning is suppressed while the import runs.
      PersistentSettings plugin_settings = PlugIn.GetPluginSettings(RhinoApp.CurrentRhinoId, false);
      PersistentSettings warnings = plugin_settings?.AddChild("Warnings");
      bool warning_settings = false;
      if (warnings != null)
      {
        warning_settings = warnings.GetBool("MissingFontWarning", false);
        warnings.SetBool("MissingFontWarning", false);
      }

      try
      {
        string path = null;
        // The loop repeats only when a non-blank path names no existing file; a blank path, a
        // cancelled prompt or a cancelled file dialog ends the command.
        while (true)
        {
          GetString get = new GetString();
          get.SetCommandPrompt(LocalizeString("Name of the Rhino file to open", 2731));
          int btn_index = get.AddOption(LocalizeString("Browse", 2732));
          get.AcceptNothing(false);
          get.Get();
          if (get.CommandResult() != Result.Success)
            return get.CommandResult();

          if (get.Result() == GetResult.Option  && get.OptionIndex() == btn_index)
          {
            var fileDialog = new Eto.Forms.OpenFileDialog { MultiSelect = false, Title = LocalizeString("Import layouts from file", 4382) };
            fileDialog.Filters.Add(new FileFilter(LocalizeString("Rhino 3D Models (*.3dm)", 1793), new[] { LocalizeString("*.3dm", 1794) }));
            if (fileDialog.ShowDialog(RhinoEtoApp.MainWindow) != DialogResult.Ok)
              return Result.Cancel;
            path = fileDialog.FileName;
          }
          else
          {
            path = get.StringResult();
          }

          if (string.IsNullOrWhiteSpace(path))
            return Result.Cancel;
          if (File.Exists(path))
            break;

          RhinoApp.WriteLine(LocalizeString("File not found.", 2733));
        }

        Rhino.DocObjects.ViewInfo[] pageviews;
        try
        {
          pageviews = Rhino.FileIO.File3dm.ReadPageViews(path);
        }
        catch (Exception e)
        {
          RhinoApp.WriteLine(e.Message);
          return Result.Failure;
        }
        if (pageviews == null || pageviews.Length < 1)
          return Result.Cancel;

        int count = pageviews.Length;
        GetInteger getint = new GetInteger();
        getint.SetCommandPrompt(LocalizeString("Layout page number to import", 2840));
        // Only a lower limit of 1 is set, so numbers above the page count are rejected after the
        // prompt; with 3 pages, entering 5 returns Cancel.
        getint.SetLowerLimit(1, false);
        getint.SetDefaultInteger(1);
        getint.Get();
        if (getint.CommandResult() != Result.Success)
          return getint.CommandResult();

        int number = getint.Number();
        if (number < 1 || number > count)
          return Result.Cancel;

        // Pages are numbered from 1 for the user, so page 1 is pageviews[0].
        Rhino.DocObjects.ViewInfo pageview = pageviews[number - 1];

        bool rc;
        try
        {
          rc = doc.Views.ImportPageView(path, pageview.Viewport.Id, pageview.Name);
        }
        catch (Exception e)
        {
          RhinoApp.WriteLine(e.Message);
          return Result.Failure;
        }
        // A failed import returns Failure, and the finally block still restores the warning
        // setting.
        if (!rc)
          return Result.Failure;

        // We don't want this setting to persist between the commands,
        // so clear it, even though we already stored it
        if (warnings != null)
          warnings.SetBool("MissingFontWarning", false);

        doc.Views.Redraw();
      }
      finally
      {
        // reset settings to original values
        if (warnings != null)
          warnings.SetBool("MissingFontWarning", warning_settings);
      }

      return Result.Success;
    }
  }
}
