/*
 * Exports page layouts to files. Interactive runs hand off to the dialog; scripted runs use a
 * batch-mode view model instead. That model loads the layouts, applies the names typed at the
 * prompt, builds headless documents, and then writes them, and these calls must happen in that
 * order.
 */
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.Layouts
{
  public sealed class LayoutExportCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("ExportLayout");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (doc == null)
        return Result.Failure;

      if (mode == RunMode.Interactive)
      {
        LayoutExportDialog dialog = new LayoutExportDialog(doc);
        return dialog.ExportResult;
      }
      return RunScripted(doc);
    }

    /// <summary>
    /// Called when command is run as RunMode.Scripted
    /// </summary>
    private static Result RunScripted(RhinoDoc doc)
    {
      LayoutExportViewModel vm = new LayoutExportViewModel(doc)
      {
        BatchMode = true
      };
      if (!vm.GetLayoutsList())
        return Result.Nothing;

      GetString gs = new GetString();
      gs.SetCommandPrompt(Localization.LocalizeString("Layout names to export separated by semicolons (Enter = all)", 4226));
      gs.AcceptNothing(true);
      OptionToggle optionSeparateFiles = new OptionToggle(vm.SeparateFiles, Localization.LocalizeCommandOptionValue("No", 4229), Localization.LocalizeCommandOptionValue("Yes", 4230));
      gs.AddOptionToggle(Localization.LocalizeCommandOptionName("SeparateFiles", 4228), ref optionSeparateFiles);

      string namesList = string.Empty;
      bool done = false;
      // Option results loop back to re-prompt after the toggle changes; pressing Enter leaves
      // namesList empty, which selects every layout.
      while (!done)
      {
        var rc = gs.Get();
        if (rc == GetResult.Nothing)
          done = true;
        else if (rc == GetResult.String)
        {
          namesList = gs.StringResult();
          done = true;
        }
        else if (rc != GetResult.Option)
          return Result.Cancel;
      }

      // Read after the loop, since the toggle may flip several times before the names are entered.
      vm.SeparateFiles = optionSeparateFiles.CurrentValue;

      // One unmatched name fails the whole export rather than exporting only the matches.
      List<string> unknown = vm.ApplyLayoutNameSelection(namesList);
      if (unknown.Any())
      {
        RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Layout not found: {0}", 4227), string.Join(", ", unknown)));
        return Result.Failure;
      }

      // Builds the headless documents that OnExportLayouts writes and then disposes.
      vm.OnOkButtonClicked();

      if (!vm.OnExportLayouts())
        return Result.Cancel;

      return Result.Success;
    }
  }
}
