/*
 * Runs Rhino's print dialog and command-line (scripted) printing as a hidden command that exists
 * mainly to reach its persistent Settings from static callbacks. The host calls ShowPrintDialog or
 * ScriptedPrint with named parameters; each reads a "doc" runtime serial number and writes an
 * integer Result back under "result". The dialog path shows the Print UI, saves the chosen options
 * and passes the shared PrintInterfaceTable.ViewModel to PrintFromViewModel, which sends pages to
 * PDF, image files or a system printer depending on the printer index. The scripted path builds a
 * view model from the same settings and walks nested command-line option prompts that record
 * choices in a ScriptedPrintState. Apply replays those choices onto the view model after each
 * change and again when Preview opens the dialog. PrintInterfaceTable.ViewModel is static state
 * shared by the dialog, the scripted path and the printing code.
 */
#pragma warning disable 0472

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.FileIO;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Forms;
using Rhino.UI.Forms.ViewModels;
using ViewCapture = Rhino.Display.ViewCapture;

namespace Commands.Commands
{
  /// <summary>
  /// RunCommand does nothing; Rhino constructs the command when its plug-in loads, which is what
  /// gives the static callbacks an instance whose Settings they can read.
  /// </summary>
  [Rhino.Commands.CommandStyle(Style.Hidden)]
  public class PrintDialogCallback : Rhino.Commands.Command
  {
    /// <summary>
    /// Set by the constructor and never cleared; null until Rhino has constructed the command, and
    /// ShowDialogAndPrint dereferences it directly, so that method requires construction to have
    /// happened first.
    /// </summary>
    private static PrintDialogCallback m_instance;
    public PrintDialogCallback()
    {
      m_instance = this;
    }

    /// <summary>
    /// Null-propagating, so callers see null rather than an exception before construction;
    /// ShowPrintDialog then treats the log as disabled and RunScriptedPrint returns Failure.
    /// </summary>
    internal static PersistentSettings PrintSettings => m_instance?.Settings;

    /// <summary>
    /// Called by the host when the Print Dialog is started.
    /// </summary>
    public static void ShowPrintDialog(object sender, NamedParametersEventArgs args)
    {
      // A missing "ShowPrintLog" key and a missing settings object both leave the log disabled; it
      // is set before BeginPrint so the whole session follows one setting.
      PrintLog.Enabled = PrintSettings?.GetBool("ShowPrintLog", false) ?? false;
      // BeginPrint and the EndPrint in the finally block bracket every call, including one that
      // throws.
      PrintLog.BeginPrint();
      try
      {
        // The helper, not this method, fills in "result", so a thrown exception leaves the host
        // with no result set by this path.
        ShowPrintDialogHelper(args);
      }
      catch (Exception ex)
      {
        // The exception is logged and then rethrown unchanged, so the host still sees the failure.
        PrintLog.WriteException(ex);
        throw;
      }
      finally
      {
        PrintLog.EndPrint();
      }
    }

    /// <summary>
    /// Writes Failure first so that a missing "doc" parameter leaves Failure as the reported result
    /// instead of an unset value.
    /// </summary>
    private static void ShowPrintDialogHelper(NamedParametersEventArgs args)
    {
      // Default result is Failure in case something goes wrong.
      args.Set("result", (int)Result.Failure);

      // TryGetUnsignedInt returns false when the host passed no "doc" parameter or one of another
      // type.
      if (!args.TryGetUnsignedInt("doc", out uint docRuntimeSerialNumber))
        return;

      // The serial number is passed on without checking that a document exists for it; the print
      // dialog code resolves it.
      args.Set("result", (int)PrintDialogCallback.ShowDialogAndPrint(docRuntimeSerialNumber));
    }
    public override string EnglishName => "TestPrintDialogCallback";

    /// <summary>
    /// Printing is reached only through the static callbacks; running the command by name just
    /// reports Success.
    /// </summary>
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      return Result.Success;
    }

    /// <summary>
    /// Called by the host when the Print Command is called from a script.
    /// </summary>
    public static void ScriptedPrint(object sender, NamedParametersEventArgs args)
    {
      // Preset to Failure so every early return below reports Failure.
      args.Set("result", (int)Result.Failure);

      if (!args.TryGetUnsignedInt("doc", out uint docRuntimeSerialNumber))
        return;

      // FromRuntimeSerialNumber yields null for a serial number with no open document, which is
      // reported as Failure.
      RhinoDoc doc = RhinoDoc.FromRuntimeSerialNumber(docRuntimeSerialNumber);
      if (doc == null)
        return;

      args.Set("result", (int)PrintDialogCallback.RunScriptedPrint(doc));
    }

    /// <summary>
    /// Shows the Print dialog and performs printing.
    /// </summary>
    internal static Result ShowDialogAndPrint(uint documentRuntimeSerialNumber, Action<PrintOptionsViewModel> configure = null)
    {
      // Requires m_instance to be set; these settings are both read by the dialog and written by
      // SaveSettings after a successful dialog.
      var settings = m_instance.Settings;

      string title = Rhino.UI.Localization.LocalizeString("Print", 2557);
      // The configure callback is passed through to the dialog; RunScriptedPrint's Preview uses it
      // to push command-line choices onto the view model before display.
      Result result = PrintDialogUi.ShowPrintDialog(title, documentRuntimeSerialNumber, settings, false, true, configure);

      // After any outcome other than Cancel, the dialog's own ShowPrintLog choice replaces the
      // persisted flag read in ShowPrintDialog, so the rest of this print follows what the user
      // ticked.
      if (result != Result.Cancel && PrintInterfaceTable.ViewModel is not null)
        PrintLog.Enabled = PrintInterfaceTable.ViewModel.ShowPrintLog;

      PrintLog.WriteDialogClosed(result);

      // Any outcome other than Success clears the log and returns early; only Cancel drops the
      // view model, so a Nothing result keeps it, which RunScriptedPrint's Preview loop relies on
      // to continue.
      if (result != Result.Success)
      {
        PrintLog.Clear();
        // On cancel, drop the view model so a later print does not pick it up.
        if (result == Result.Cancel)
          PrintInterfaceTable.ViewModel = null;

        return result;
      }

      // Settings are saved before printing, so the user's choices persist even when output fails;
      // this line requires the dialog to have left a view model on Success.
      PrintInterfaceTable.ViewModel.SaveSettings(settings);

      return PrintFromViewModel(PrintInterfaceTable.ViewModel);
    }

    /// <summary>
    /// Prints using an already-configured view model, without showing the dialog.
    /// Called by <see cref="ShowDialogAndPrint"/> after the dialog returns and
    /// directly when printing non-interactively.
    /// </summary>
    internal static Result PrintFromViewModel(PrintOptionsViewModel vm, string pdfPath = null)
    {
      // Starts as Success and is changed only by the PDF and image branches.
      Result result = Result.Success;
      string success_str = Localization.LocalizeString("File saved successfully", 1067);
      string failure_str = Localization.LocalizeString("Failed to save", 2564);

      List<PrintFileOptions> fileOptionsList = new();
      // With multiple layouts the view model supplies one PrintFileOptions per page; otherwise a
      // single entry is built from the current single-view settings, so the list always holds at
      // least that one entry in the else case.
      if (vm.MultipleLayouts)
      {
        List<PrintFileOptions> fileOptions = vm.GetPrintFileOptions();
        fileOptionsList.AddRange(fileOptions);
      }
      else
      {
        var vcs = vm.BuildViewCaptureSettings(false, true);
        fileOptionsList.Add(new PrintFileOptions { Vcs = vcs });
      }

      string all_success_str = Localization.LocalizeString("PDF's saved successfully", 1721);
      string all_failure_str = Localization.LocalizeString("PDF's did not save successfully", 2577);

      // Logs the planned pages before any output is attempted.
      PrintLog.WriteDialogState(fileOptionsList);

      bool all_saved = true;
      // Index 0 is Rhino's PDF output, index 1 is image output, and every other index is a system
      // printer looked up by name.
      switch (vm.PrinterSelectedIndex)
      {
        case 0:
          // PDF output.
          string first_saved_pdf_path = string.Empty;
          // Fallback name for the save dialog when the document has no file name.
          string layout_name_str = Localization.LocalizeString("Untitled", 2645);
          bool multiples = false;
          RhinoDoc currentDoc = RhinoDoc.FromRuntimeSerialNumber(vm.DocumentSerialNumber);
          if (currentDoc != null)
          {
            // The extension is stripped, so a document named "Part.3dm" suggests "Part".
            var temp_layout_name = Path.GetFileNameWithoutExtension(currentDoc.Name);
            if (!string.IsNullOrEmpty(temp_layout_name))
            {
              layout_name_str = temp_layout_name;
            }
          }

          // Unless the app-wide CustomPdfSavePath flag is on, a single layout's name, when the
          // view model reports one, replaces the document name as the suggested file name.
          var have_custom_pdf_save_path = PersistentSettings.RhinoAppSettings.GetBool("CustomPdfSavePath", false);
          if (vm != null && !have_custom_pdf_save_path)
          {
            if (vm.UseSingleLayoutNameForPrint(out string single_layout_name))
            {
              layout_name_str = single_layout_name;
            }
          }

          uint docRuntimeSerialNumber = vm.DocumentSerialNumber;
          string savePath = pdfPath;
          var dialogResult = DialogResult.Ok;

          // With no path supplied the save dialog picks the destination; RunScriptedPrint's Browse
          // option reaches this branch by passing null.
          if (string.IsNullOrEmpty(savePath))
          {
            dialogResult = PrintDialogUi.ShowSavePdfFileDialog(layout_name_str, docRuntimeSerialNumber, out savePath);
          }
          else
          {
            // A supplied path for one combined file is checked for being in use up front and
            // aborts the whole print; separate files are checked one by one inside the loop
            // instead.
            if (!(vm.MultipleLayouts && vm.MultiFileExportEnabled))
            {
              if (PrintDialogUi.IsPdfInUse(savePath))
              {
                dialogResult = DialogResult.Abort;
              }
            }
          }

          // Any dialog result other than Ok, including Abort from the in-use check, becomes Cancel
          // and nothing is written.
          if (dialogResult != DialogResult.Ok)
          {
            result = Result.Cancel;
          }
          else if (vm.MultipleLayouts)
          {
            // Separate files: savePath is treated as a folder and each page gets its own FilePdf
            // and file name composed from the page list, so three layouts give three files in that
            // folder.
            if (vm.MultiFileExportEnabled)
            {
              string[] file_names = PrintFileOptions.ComposeFileNames(fileOptionsList, null, ".pdf");

              for (int file_index = 0; file_index < fileOptionsList.Count; file_index++)
              {
                var options = fileOptionsList[file_index];
                var pdf = GetPdf();
                // This break leaves only the for loop, so the summary line and the open-after-save
                // step still run.
                if (pdf == null)
                {
                  result = Result.Failure;
                  break;
                }

                RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Printing page {0}...", 1457), options.PageName));

                pdf.AddPage(options.Vcs);
                string file_name = file_names[file_index];

                if (savePath != null)
                {
                  string temp_path = Path.Combine(savePath, file_name);

                  // A file that is in use stops the loop and marks the batch as not all saved;
                  // files already written stay on disk.
                  if (PrintDialogUi.IsPdfInUse(temp_path))
                  {
                    all_saved = false;
                    break;
                  }

                  // Success is judged by File.Exists after Write, not by a return value; the first
                  // file that exists is the one later opened or revealed.
                  pdf.Write(temp_path);
                  if (File.Exists(temp_path))
                  {
                    if (string.IsNullOrEmpty(first_saved_pdf_path))
                    {
                      first_saved_pdf_path = temp_path;
                    }
                    RhinoApp.WriteLine(success_str + " " + temp_path);
                  }
                  else
                  {
                    RhinoApp.WriteLine(failure_str + " " + temp_path);
                    // A missing output file returns at once, skipping the summary line, the open
                    // step and the "Print finished" log entry.
                    return Result.Failure;
                  }

                  // Set when more than one file is planned, which makes OpenPdf reveal the folder
                  // instead of opening a single file.
                  if (fileOptionsList.Count > 1)
                  {
                    multiples = true;
                  }
                }
                else
                {
                  // Reached when the save dialog returned Ok without producing a path.
                  RhinoApp.WriteLine(Localization.LocalizeString("Failed to save to path", 3147));
                  return Result.Failure;
                }
              }

              RhinoApp.WriteLine(all_saved ? all_success_str : all_failure_str);
            }
            else
            {
              // One combined PDF: every page is added in list order and the file is written once;
              // the break below leaves the whole switch.
              var pdf = GetPdf();
              if (pdf == null)
              {
                result = Result.Failure;
                break;
              }

              foreach (var options in fileOptionsList)
              {
                RhinoApp.WriteLine(string.Format(Localization.LocalizeString("Printing page {0}...", 1458), options.PageName));
                pdf.AddPage(options.Vcs);
              }

              pdf.Write(savePath);
              bool file_exists = File.Exists(savePath);
              RhinoApp.WriteLine(file_exists ? success_str + " " + savePath : failure_str + " " + savePath);

              if (file_exists && string.IsNullOrEmpty(first_saved_pdf_path))
              {
                first_saved_pdf_path = savePath;
              }
            }
          }
          else
          {
            // Single view: the page is rebuilt from the view model rather than taken from
            // fileOptionsList.
            var pdf = GetPdf();
            if (pdf == null)
            {
              result = Result.Failure;
              break;
            }

            pdf.AddPage(vm.BuildViewCaptureSettings(false, true));
            pdf.Write(savePath);

            bool file_exists = File.Exists(savePath);
            RhinoApp.WriteLine(file_exists ? success_str + " " + savePath : failure_str + " " + savePath);

            if (file_exists && string.IsNullOrEmpty(first_saved_pdf_path))
            {
              first_saved_pdf_path = savePath;
            }
          }

          // Opening happens only when at least one file was confirmed on disk and the selected
          // printer asks for it.
          if (vm.SelectedPrinter.OpenAfterSave && !string.IsNullOrEmpty(first_saved_pdf_path))
          {
            OpenPdf(first_saved_pdf_path, multiples);
          }
          break;

        case 1:
          // Image output.
          nint printInfoArray_ptr = UnsafeNativeMethods.CRhinoPrintInfoArray_New();
          // The list can be empty only when GetPrintFileOptions returned no pages; a single
          // capture from the current settings is used then.
          if (fileOptionsList.Count == 0)
          {
            var vcs = vm.BuildViewCaptureSettings(false, true);
            if (vcs != null)
            {
              nint vcs_ptr = vcs.ConstPointer();
              UnsafeNativeMethods.CRhinoPrintInfoArray_AddItem(printInfoArray_ptr, vcs_ptr);
            }
          }
          else
          {
            foreach (var options in fileOptionsList)
            {
              var vcs = options.Vcs;
              // Pages without capture settings are skipped rather than passed as null pointers.
              if (vcs is not null)
              {
                nint vcs_ptr = vcs.ConstPointer();
                UnsafeNativeMethods.CRhinoPrintInfoArray_AddItem(printInfoArray_ptr, vcs_ptr);
              }
            }
          }

          // The native call's boolean result maps directly to Success or Failure.
          result = UnsafeNativeMethods.RHC_SendPrintToImage(printInfoArray_ptr) ? Result.Success : Result.Failure;
          UnsafeNativeMethods.CRhinoPrintInfoArray_Delete(printInfoArray_ptr);
          break;

        default:
          // All other printers.
          ViewCaptureSettings[] view_captures = fileOptionsList.Select(pfo => pfo.Vcs).ToArray();
          string printer_name = vm.SelectedPrinter.Name;
          if (!ViewCapture.SendToPrinter(printer_name, view_captures, vm.Copies, pdfPath))
          {
            PrintLog.Write(
              "Error: SendToPrinter returned false\n" +
              "Printer\t" + printer_name
            );
          }
          break;
      }

      // Logged for every path that reaches the end of the switch, but not for the early Failure
      // returns in the multi-file loop.
      PrintLog.Write("Print finished");

      return result;
    }

    /// <summary>
    /// Returns null, after telling the user, when FilePdf.Create cannot supply a PDF writer; the
    /// caller turns that into Failure.
    /// </summary>
    private static FilePdf GetPdf()
    {
      FilePdf pdf = FilePdf.Create();
      if (pdf != null)
      {
        // The advanced setting is read as an integer, and layers become optional content groups
        // only when it is exactly 1.
        int layers_setting = UnsafeNativeMethods.CRhAdvancedSettings_GetInt((AdvancedSetting)3);
        pdf.LayersAsOptionalContentGroups = 1 == layers_setting;
        return pdf;
      }

      RhinoApp.WriteLine(Localization.LocalizeString("Failed to load PDF Export plug-in", 2558));
      return null;
    }

    /// <summary>
    /// A single file opens in its default application through the shell; several files reveal the
    /// first one in Explorer on Windows or Finder on macOS, and other platforms do nothing.
    /// </summary>
    private static void OpenPdf(string filePath, bool multiples)
    {
      try
      {
        // A file removed since it was written is silently ignored.
        if (!File.Exists(filePath))
          return;

        if (!multiples)
        {
          new Process { StartInfo = new ProcessStartInfo(filePath) { UseShellExecute = true } }.Start();
        }
        else
        {
          // Show the containing folder with the first file selected
          if (HostUtils.RunningOnWindows)
          {
            // The path is quoted so folders with spaces still reach the /select argument as one
            // value.
            Process.Start("explorer.exe", "/select,\"" + filePath + "\"");
            return;
          }
          if (HostUtils.RunningOnOSX)
            Process.Start("/usr/bin/open", "-R \"" + filePath + "\"");
        }
      }
      catch
      {
      }
    }

    /// <summary>
    /// Maps the first selected layout index to its page name; returns an empty string when nothing
    /// is selected or the index is beyond PageViewItems.
    /// </summary>
    private static string FindLayoutName()
    {
      int? layout_index = PrintInterfaceTable.ViewModel.SelectedLayouts?.FirstOrDefault();
      if (!layout_index.HasValue)
        return string.Empty;

      PageViewItem item = PrintInterfaceTable.ViewModel.PageViewItems.ElementAtOrDefault(layout_index.Value);
      if (item == null)
        return string.Empty;

      return item.PageName;
    }

    /// <summary>
    /// Runs the command-line version of printing: Go prints, Setup edits
    /// options and Preview shows the dialog with the chosen options applied.
    /// </summary>
    internal static Result RunScriptedPrint(RhinoDoc doc)
    {
      PersistentSettings settings = PrintSettings;
      if (settings == null)
        return Result.Failure;

      // The view model is built from the saved print settings and then bound to this document by
      // Update before any prompt reads it.
      PrintOptionsViewModel vm = PrintInterfaceTable.GetViewModelForPrinting(settings, false);
      vm.Update(doc.RuntimeSerialNumber, settings, false);
      // Accumulates every command-line choice across Setup visits so Apply can replay them all.
      var state = new ScriptedPrintState();
      Result result = Result.Cancel;

      var go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Print", 4268));
      go.SetCommandPromptDefault(Localization.LocalizeString("Go", 4269));
      // Accepting nothing lets a bare Enter act like the Go default.
      go.AcceptNothing(true);
      int go_index = go.AddOption(Localization.LocalizeCommandOptionName("Go", 4298));
      int setup_index = go.AddOption(Localization.LocalizeCommandOptionName("Setup", 4299));
      int preview_index = go.AddOption(Localization.LocalizeCommandOptionName("Preview", 4300));

      while (true)
      {
        GetResult get_result = go.Get();
        CommandLineOption option = go.Option();
        // Non-option results become -1, which matches none of the option indexes.
        int option_index = get_result == GetResult.Option && option != null ? option.Index : -1;

        // Enter or Go prints straight away with the view model as currently configured.
        if (get_result == GetResult.Nothing || option_index == go_index)
          return Print(doc, vm);

        if (option_index == setup_index)
        {
          // Setup returns Success when its menu ends normally, and the Print prompt is shown
          // again; a Cancel from it ends the command.
          if (GetSetupOptions(doc, vm, state) == Result.Success)
            continue;
          return Result.Cancel;
        }

        // Escape or any other input leaves the loop and returns result, which is Cancel unless a
        // Preview already ran.
        if (option_index != preview_index)
          break;

        // Preview opens the full dialog with the recorded choices applied; printing or cancelling
        // there ends the command with that result.
        Result preview_result = ShowDialogAndPrint(doc.RuntimeSerialNumber, state.Apply);
        if (preview_result != Result.Nothing)
          return preview_result;

        // A Nothing result from the dialog restarts the prompt with a fresh view model and empty
        // state, and an Escape afterwards reports Success.
        vm = PrintInterfaceTable.GetViewModelForPrinting(settings, false);
        state = new ScriptedPrintState();
        result = Result.Success;
      }

      return result;
    }

    /// <summary>
    /// Prompts for an output path only when the printer writes a file of known type; otherwise a
    /// null path is passed straight to PrintFromViewModel.
    /// </summary>
    private static Result Print(RhinoDoc doc, PrintOptionsViewModel vm)
    {
      string output_path = null;
      string extension = OutputFileExtension(vm);
      if (extension != null)
      {
        bool is_rhino_pdf = vm.SelectedPrinter.IsRhinoPdf;
        // Rhino's PDF output reads the shared view model, so this one is installed there before
        // printing.
        if (is_rhino_pdf)
          PrintInterfaceTable.ViewModel = vm;

        // Separate files need a folder rather than a file name, which changes both the prompt and
        // the default path.
        bool separate_files = is_rhino_pdf && SavesSeparateFiles(vm);
        string default_path = DefaultOutputPath(doc, separate_files, extension);

        var gs = new GetString();
        gs.SetCommandPrompt(separate_files ? Localization.LocalizeString("Folder", 4270) : Localization.LocalizeString("File name", 4271));
        int browse_index = gs.AddOption(Localization.LocalizeCommandOptionName("Browse", 4301));
        if (!string.IsNullOrEmpty(default_path))
        {
          gs.SetDefaultString(default_path);
          gs.AcceptNothing(true);
        }

        GetResult get_result = gs.Get();
        if (get_result == GetResult.String)
          output_path = gs.StringResult().Trim(' ', '"');
        else if (get_result == GetResult.Nothing)
          output_path = default_path;
        else if (get_result != GetResult.Option || gs.OptionIndex() != browse_index)
          return Result.Cancel;

        // A null path after Browse lets the save dialog pick the destination
        if (output_path != null)
        {
          // Typed input that is blank after trimming cancels rather than printing to an empty
          // path.
          if (string.IsNullOrWhiteSpace(output_path))
            return Result.Cancel;
          // Only a single file gets the extension added, so "plan" becomes "plan.pdf"; a folder is
          // left as typed.
          if (!separate_files && !Path.HasExtension(output_path))
            output_path += extension;
        }
      }

      return PrintFromViewModel(vm, output_path);
    }

    /// <summary>
    /// Returns the extension of the file a printer writes, or null when no path should be asked
    /// for: Rhino PDF always writes .pdf, image printers and non-Windows system printers never get
    /// a path.
    /// </summary>
    private static string OutputFileExtension(PrintOptionsViewModel vm)
    {
      PrinterDefinition printer = vm.SelectedPrinter;
      if (printer == null)
        return null;
      if (printer.IsRhinoPdf)
        return ".pdf";
      if (printer.IsImagePrinter || !HostUtils.RunningOnWindows)
        return null;

      // Matching is case-insensitive on the lowered name, so a printer called "Office PDF Writer"
      // yields ".pdf"; "xps" needs "microsoft" in the same name.
      string name = (printer.Name ?? string.Empty).ToLowerInvariant();
      if (name.Contains("pdf") || name.Contains("adobe"))
        return ".pdf";
      if (name.Contains("xps") && name.Contains("microsoft"))
        return ".xps";
      return null;
    }

    /// <summary>
    /// Null when the document has never been saved or its path has no folder, in which case no
    /// default is offered.
    /// </summary>
    private static string DefaultOutputPath(RhinoDoc doc, bool separateFiles, string extension)
    {
      if (string.IsNullOrEmpty(doc.Path))
        return null;

      string folder = Path.GetDirectoryName(doc.Path);
      if (string.IsNullOrEmpty(folder))
        return null;

      if (separateFiles)
        return folder;

      // A document at /work/house.3dm with ".pdf" gives /work/house.pdf.
      return Path.Combine(folder, Path.GetFileNameWithoutExtension(doc.Path) + extension);
    }

    private static bool SavesSeparateFiles(PrintOptionsViewModel vm)
    {
      // The same condition PrintFromViewModel uses to write one file per layout.
      return vm.MultipleLayouts && vm.MultiFileExportEnabled;
    }

    /// <summary>
    /// Each sub-menu edits both the state and the view model; Enter and Escape both close Setup
    /// with Success, so Escape returns to the Print prompt instead of ending the command.
    /// </summary>
    private static Result GetSetupOptions(RhinoDoc doc, PrintOptionsViewModel vm, ScriptedPrintState state)
    {
      var go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Setup", 4272));
      int destination_index = go.AddOption(Localization.LocalizeCommandOptionName("Destination", 4302));
      int view_index = go.AddOption(Localization.LocalizeCommandOptionName("View", 4303));
      int margins_index = go.AddOption(Localization.LocalizeCommandOptionName("Margins", 4304));
      int object_sizes_index = go.AddOption(Localization.LocalizeCommandOptionName("ObjectSizes", 4305));
      int visibility_index = go.AddOption(Localization.LocalizeCommandOptionName("Visibility", 4306));
      go.AcceptNothing(true);

      while (true)
      {
        GetResult get_result = go.Get();
        if (get_result == GetResult.Nothing || get_result == GetResult.Cancel)
          break;

        CommandLineOption option = go.Option();
        // An option-type result without an option object is treated as cancelling the whole
        // scripted print.
        if (option == null)
          return Result.Cancel;

        if (option.Index == destination_index)
          SubOptionDestination(vm, state);
        else if (option.Index == view_index)
          SubOptionView(doc, vm, state);
        else if (option.Index == margins_index)
          SubOptionMargins(vm, state);
        else if (option.Index == object_sizes_index)
          SubOptionWidths(vm, state);
        else if (option.Index == visibility_index)
          SubOptionVisibility(vm, state);
      }

      return Result.Success;
    }

    /// <summary>
    /// Each change is stored in state and applied at once, so the toggles and defaults shown on the
    /// next pass reflect the view model.
    /// </summary>
    private static void SubOptionDestination(PrintOptionsViewModel vm, ScriptedPrintState state)
    {
      var go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Destination", 4273));
      go.AcceptNothing(true);
      if (vm.SelectedPrinter != null)
        go.SetCommandPromptDefault(vm.SelectedPrinter.Name);

      int printer_index = go.AddOption(Localization.LocalizeCommandOptionName("Printer", 4307));
      int page_size_index = go.AddOption(Localization.LocalizeCommandOptionName("PageSize", 4308));
      var output_type = new OptionToggle(vm.VectorOutput, Localization.LocalizeCommandOptionValue("Raster", 4340), Localization.LocalizeCommandOptionValue("Vector", 4341));
      int output_type_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("OutputType", 4309), ref output_type);
      var layout_page_size = new OptionToggle(vm.UseLayoutSizeForPdfPageSize, Localization.LocalizeCommandOptionValue("No", 4342), Localization.LocalizeCommandOptionValue("Yes", 4343));
      int layout_page_size_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("UseLayoutPageSize", 4310), ref layout_page_size);
      // Order matches the list below: PrintColor gives 1, BlackAndWhite gives 2, and anything else
      // is treated as DisplayColor, 0.
      int color_mode = vm.PrintColor ? 1 : vm.BlackAndWhite ? 2 : 0;
      int color_index = go.AddOptionList(Localization.LocalizeCommandOptionName("OutputColor", 4311), new[]
      {
        Localization.LocalizeCommandOptionValue("DisplayColor", 4344),
        Localization.LocalizeCommandOptionValue("PrintColor", 4345),
        Localization.LocalizeCommandOptionValue("BlackWhite", 4346)
      }, color_mode);
      // Calibration values are bounded below by 0.01 so a scale of zero or less cannot be entered.
      var calibrate_x = new OptionDouble(vm.ScaleX, true, 0.01);
      int calibrate_x_index = go.AddOptionDouble(Localization.LocalizeCommandOptionName("CalibrateXScale", 4312), ref calibrate_x, Localization.LocalizeString("Actual (wanted) width divided by measured (printed) width", 4274));
      var calibrate_y = new OptionDouble(vm.ScaleY, true, 0.01);
      int calibrate_y_index = go.AddOptionDouble(Localization.LocalizeCommandOptionName("CalibrateYScale", 4313), ref calibrate_y, Localization.LocalizeString("Actual (wanted) height divided by measured (printed) height", 4275));

      while (true)
      {
        GetResult get_result = go.Get();
        CommandLineOption option = go.Option();
        if (get_result == GetResult.Nothing || get_result == GetResult.Cancel || option == null)
          break;

        if (option.Index == printer_index)
        {
          var gs = new GetString();
          gs.SetCommandPrompt(Localization.LocalizeString("Printer Name", 4276));
          gs.AcceptNothing(true);
          // GetLiteralString keeps spaces, so multi-word printer names arrive whole; a name
          // matching no printer leaves the selection unchanged.
          if (gs.GetLiteralString() == GetResult.String)
          {
            state.PrinterName = gs.StringResult();
            state.Apply(vm);
            if (vm.SelectedPrinter != null)
              go.SetCommandPromptDefault(vm.SelectedPrinter.Name);
          }
        }
        else if (option.Index == page_size_index)
        {
          RcPageSize page_size = vm.SelectedPrinter?.SelectedPageSize;
          // Without a selected page size the prompts start from 1 mm.
          double width = page_size?.WidthMm ?? 1.0;
          double height = page_size?.HeightMm ?? 1.0;
          // Both numbers must be confirmed; cancelling the height discards the new width too.
          if (RhinoGet.GetNumber(Localization.LocalizeString("Width in mm", 4277), false, ref width) == Result.Success)
          {
            if (RhinoGet.GetNumber(Localization.LocalizeString("Height in mm", 4278), false, ref height) == Result.Success)
            {
              state.PageWidthMm = width;
              state.PageHeightMm = height;
              state.Apply(vm);
            }
          }
        }
        else if (option.Index == output_type_index)
        {
          state.VectorOutput = output_type.CurrentValue;
          state.Apply(vm);
        }
        else if (option.Index == layout_page_size_index)
        {
          state.UseLayoutPageSize = layout_page_size.CurrentValue;
          state.Apply(vm);
        }
        else if (option.Index == color_index)
        {
          state.ColorMode = option.CurrentListOptionIndex;
          state.Apply(vm);
        }
        else if (option.Index == calibrate_x_index || option.Index == calibrate_y_index)
        {
          // Both calibration values are stored whenever either one changes.
          state.CalibrateX = calibrate_x.CurrentValue;
          state.CalibrateY = calibrate_y.CurrentValue;
          state.Apply(vm);
        }
      }
    }

    private static void SubOptionView(RhinoDoc doc, PrintOptionsViewModel vm, ScriptedPrintState state)
    {
      var go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("View and output scale", 4279));
      go.AcceptNothing(true);
      go.SetCommandPromptDefault(ViewDescription(doc, vm));

      int viewport_index = go.AddOption(Localization.LocalizeCommandOptionName("Viewport", 4314));
      // Viewport gives 1, Window gives 2, and anything else is shown as Extents, 0, matching the
      // list order.
      int view_area = vm.Viewport ? 1 : vm.Window ? 2 : 0;
      int view_area_index = go.AddOptionList(Localization.LocalizeCommandOptionName("ViewportArea", 4315), new[]
      {
        Localization.LocalizeCommandOptionValue("Extents", 4347),
        Localization.LocalizeCommandOptionValue("Viewport", 4348),
        Localization.LocalizeCommandOptionValue("Window", 4349)
      }, view_area);
      int multiple_layouts_index = go.AddOption(Localization.LocalizeCommandOptionName("MultipleLayouts", 4316));
      var all_layouts = new OptionToggle(AllLayoutsSelected(doc, vm), LOC.COV("No"), LOC.COV("Yes"));
      int all_layouts_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("AllLayouts", 4317), ref all_layouts);
      // Plot scale index 1 is the scale-to-fit choice used throughout this file.
      var scale_to_fit = new OptionToggle(vm.PlotScaleSelectedIndex == 1, LOC.COV("No"), LOC.COV("Yes"));
      int scale_to_fit_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("ScaleToFit", 4318), ref scale_to_fit);
      int scale_index = go.AddOption(Localization.LocalizeCommandOptionName("Scale", 4319));

      while (true)
      {
        GetResult get_result = go.Get();
        CommandLineOption option = go.Option();
        if (get_result == GetResult.Nothing || get_result == GetResult.Cancel || option == null)
          break;

        if (option.Index == viewport_index)
        {
          string id_or_name = string.Empty;
          if (RhinoGet.GetString(Localization.LocalizeString("Viewport Id or name", 4280), true, ref id_or_name) == Result.Success)
          {
            // Accepts a Guid or a case-insensitive viewport name; the first matching view wins,
            // and no match leaves Guid.Empty, which is ignored.
            if (!Guid.TryParse(id_or_name, out Guid viewport_id))
            {
              viewport_id = doc.Views.GetViewList(ViewTypeFilter.All)
                .FirstOrDefault(v => string.Equals(v.MainViewport.Name, id_or_name, StringComparison.OrdinalIgnoreCase))?.MainViewport.Id ?? Guid.Empty;
            }
            if (viewport_id != Guid.Empty)
            {
              state.ViewportId = viewport_id;
              // A viewport choice clears any layout list so Apply prints that single view.
              state.LayoutPages = null;
              state.Apply(vm);
            }
          }
        }
        else if (option.Index == view_area_index)
        {
          int area = option.CurrentListOptionIndex;
          // Window needs a window picked with GetPrintWindow; if that fails the previous area is
          // kept.
          if (area != 2 || vm.GetPrintWindow(true) == Result.Success)
          {
            // For a single view the currently selected view is recorded so Apply reselects it
            // along with the window area.
            if (area == 2 && state.LayoutPages == null)
            {
              ImageListItem item = vm.ViewAndLayoutNames.ElementAtOrDefault(vm.SelectedViewIndex);
              if (item != null && Guid.TryParse(item.Key, out Guid view_id))
                state.ViewportId = view_id;
            }
            state.ViewArea = area;
            state.Apply(vm);
          }
        }
        else if (option.Index == multiple_layouts_index)
        {
          string page_list = string.Empty;
          if (RhinoGet.GetString(Localization.LocalizeString("Multipage Definition", 4281), true, ref page_list) == Result.Success && page_list.Length > 0)
          {
            // Input that parses to no pages is ignored and the previous layout choice stands.
            List<int> pages = ParsePageNumbers(page_list);
            if (pages.Count > 0)
            {
              state.LayoutPages = pages.ToArray();
              state.ViewportId = Guid.Empty;
              state.Apply(vm);
            }
          }
        }
        else if (option.Index == all_layouts_index)
        {
          if (all_layouts.CurrentValue)
          {
            // An empty array means every layout, as opposed to null, which means a single view.
            state.LayoutPages = new int[0];
            state.ViewportId = Guid.Empty;
          }
          else
          {
            // Turning AllLayouts off falls back to the view currently selected in the view model.
            ImageListItem item = vm.ViewAndLayoutNames.ElementAtOrDefault(vm.SelectedViewIndex);
            if (item != null && Guid.TryParse(item.Key, out Guid view_id))
            {
              state.LayoutPages = null;
              state.ViewportId = view_id;
            }
          }
          state.Apply(vm);
        }
        else if (option.Index == scale_to_fit_index)
        {
          // The two values are kept mutually exclusive because Apply checks ScaleToFit before
          // Scale.
          if (scale_to_fit.CurrentValue)
          {
            state.ScaleToFit = true;
            state.Scale = null;
          }
          else
          {
            state.ScaleToFit = null;
            // A scale of 1.0 means one paper unit shows one model unit after unit conversion.
            state.Scale = 1.0;
          }
          state.Apply(vm);
        }
        else if (option.Index == scale_index)
        {
          double scale = 1.0;
          // The prompt starts from 1.0 rather than from the view model's current scale.
          if (RhinoGet.GetNumber(Localization.LocalizeString("Scale", 4282), true, ref scale) == Result.Success)
          {
            state.Scale = scale;
            state.ScaleToFit = null;
            state.Apply(vm);
          }
        }

        // Apply can change the layout selection and plot scale, so the toggles and prompt are
        // refreshed from the view model after every choice.
        all_layouts.CurrentValue = AllLayoutsSelected(doc, vm);
        scale_to_fit.CurrentValue = vm.PlotScaleSelectedIndex == 1;
        go.SetCommandPromptDefault(ViewDescription(doc, vm));
      }
    }

    /// <summary>
    /// Three layouts with all three checked, or none checked, count as all; two of three do not.
    /// </summary>
    private static bool AllLayoutsSelected(RhinoDoc doc, PrintOptionsViewModel vm)
    {
      if (!vm.MultipleLayouts)
        return false;

      int checked_count = vm.PageViewItems?.Count(p => p.Checked) ?? 0;
      return checked_count == 0 || checked_count == doc.Views.GetPageViews().Length;
    }

    private static string ViewDescription(RhinoDoc doc, PrintOptionsViewModel vm)
    {
      if (vm.MultipleLayouts)
      {
        if (AllLayoutsSelected(doc, vm))
          return Localization.LocalizeString("All layouts", 4283);

        // Checked pages are listed by page number, so pages 3 and 1 show as "1,3".
        return string.Join(",", vm.PageViewItems.Where(p => p.Checked).Select(p => p.PageNumber).OrderBy(n => n));
      }

      return vm.ViewAndLayoutNames.ElementAtOrDefault(vm.SelectedViewIndex)?.Text ?? string.Empty;
    }

    private static void SubOptionMargins(PrintOptionsViewModel vm, ScriptedPrintState state)
    {
      // Switching units to millimeters first makes the margin bindings read below, and used as
      // defaults, come out in mm.
      vm.MarginUnitsSelectedIndex = 2; // millimeters
      var go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Margins in mm", 4284));
      go.AcceptNothing(true);

      // Each margin is bounded below by zero.
      var left = new OptionDouble(vm.MarginLeftBinding, true, 0.0);
      var right = new OptionDouble(vm.MarginRightBinding, true, 0.0);
      var top = new OptionDouble(vm.MarginTopBinding, true, 0.0);
      var bottom = new OptionDouble(vm.MarginBottomBinding, true, 0.0);
      int left_index = go.AddOptionDouble(Localization.LocalizeCommandOptionName("LeftMargin", 4320), ref left, Localization.LocalizeString("Left margin in mm", 4285));
      int right_index = go.AddOptionDouble(Localization.LocalizeCommandOptionName("RightMargin", 4321), ref right, Localization.LocalizeString("Right margin in mm", 4286));
      int top_index = go.AddOptionDouble(Localization.LocalizeCommandOptionName("TopMargin", 4322), ref top, Localization.LocalizeString("Top margin in mm", 4287));
      int bottom_index = go.AddOptionDouble(Localization.LocalizeCommandOptionName("BottomMargin", 4323), ref bottom, Localization.LocalizeString("Bottom margin in mm", 4288));

      while (true)
      {
        GetResult get_result = go.Get();
        CommandLineOption option = go.Option();
        if (get_result == GetResult.Nothing || get_result == GetResult.Cancel || option == null)
          break;

        if (option.Index == left_index)
          state.MarginLeftMm = left.CurrentValue;
        else if (option.Index == right_index)
          state.MarginRightMm = right.CurrentValue;
        else if (option.Index == top_index)
          state.MarginTopMm = top.CurrentValue;
        else if (option.Index == bottom_index)
          state.MarginBottomMm = bottom.CurrentValue;

        // The whole state is reapplied, not only the margin just changed.
        state.Apply(vm);
      }
    }

    private static void SubOptionWidths(PrintOptionsViewModel vm, ScriptedPrintState state)
    {
      var go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("ObjectSizes", 4289));
      go.AcceptNothing(true);

      // The toggle is the inverse of MatchPatternDefinition: true shows UseDisplay and false shows
      // UsePatternDefinition, and the value is inverted again when stored.
      var linetype = new OptionToggle(!vm.MatchPatternDefinition, Localization.LocalizeCommandOptionValue("UsePatternDefinition", 4350), Localization.LocalizeCommandOptionValue("UseDisplay", 4351));
      int linetype_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("Linetype", 4324), ref linetype);
      var line_width_scale = new OptionDouble(vm.WireThickenessScale, true, 0.001);
      int line_width_scale_index = go.AddOptionDouble(Localization.LocalizeCommandOptionName("LineWidthScale", 4325), ref line_width_scale, Localization.LocalizeString("Line width scale", 4290));
      // Starts from the list entry at the selected index, or 0 when the index is out of range;
      // Apply later snaps the entered width to the nearest list value.
      var default_line_width = new OptionDouble(vm.DefaultLineWidth.Values.ToList().ElementAtOrDefault(vm.DefaultLineWidthSelectedIndex), true, 0.0);
      int default_line_width_index = go.AddOptionDouble(Localization.LocalizeCommandOptionName("DefaultLineWidth", 4326), ref default_line_width, Localization.LocalizeString("Default line width in mm (0==hairline)", 4291));
      var point_size = new OptionDouble(vm.PointObjects);
      int point_size_index = go.AddOptionDouble(Localization.LocalizeCommandOptionName("PointObject", 4327), ref point_size, Localization.LocalizeString("Point object size in mm", 4292));
      var arrowhead = new OptionDouble(vm.ArrowHeadSize);
      int arrowhead_index = go.AddOptionDouble(Localization.LocalizeCommandOptionName("Arrowhead", 4328), ref arrowhead, Localization.LocalizeString("Arrowhead size in mm", 4293));
      // The view model stores text dot size in tenths of a point, so a scale of 1.2 is shown as 12
      // points.
      var text_dot = new OptionDouble(vm.TextDotScale * 10.0);
      int text_dot_index = go.AddOptionDouble(Localization.LocalizeCommandOptionName("Textdot", 4329), ref text_dot, Localization.LocalizeString("Text dot font size in points", 4294));

      while (true)
      {
        GetResult get_result = go.Get();
        CommandLineOption option = go.Option();
        if (get_result == GetResult.Nothing || get_result == GetResult.Cancel || option == null)
          break;

        if (option.Index == linetype_index)
          state.MatchPatternDefinition = !linetype.CurrentValue;
        else if (option.Index == line_width_scale_index)
          state.LineWidthScale = line_width_scale.CurrentValue;
        else if (option.Index == default_line_width_index)
          state.DefaultLineWidthMm = default_line_width.CurrentValue;
        else if (option.Index == point_size_index)
          state.PointSizeMm = point_size.CurrentValue;
        else if (option.Index == arrowhead_index)
          state.ArrowheadMm = arrowhead.CurrentValue;
        else if (option.Index == text_dot_index)
          state.TextDotPoints = text_dot.CurrentValue;

        state.Apply(vm);
      }
    }

    private static void SubOptionVisibility(PrintOptionsViewModel vm, ScriptedPrintState state)
    {
      var go = new GetOption();
      go.SetCommandPrompt(Localization.LocalizeString("Visibility", 4295));
      go.AcceptNothing(true);

      var background = new OptionToggle(vm.BackgroundColor, Localization.LocalizeCommandOptionValue("Hide", 4352), Localization.LocalizeCommandOptionValue("Show", 4353));
      int background_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("BackgroundColor", 4330), ref background);
      var background_bitmap = new OptionToggle(vm.BackgroundBitmap, Localization.LocalizeCommandOptionValue("Hide", 4354), Localization.LocalizeCommandOptionValue("Show", 4355));
      int background_bitmap_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("BackgroundBitmap", 4331), ref background_bitmap);
      var wallpaper = new OptionToggle(vm.Wallpaper, Localization.LocalizeCommandOptionValue("Hide", 4356), Localization.LocalizeCommandOptionValue("Show", 4357));
      int wallpaper_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("Wallpaper", 4332), ref wallpaper);
      var only_selected = new OptionToggle(vm.OnlySelectedObjects, Localization.LocalizeCommandOptionValue("No", 4358), Localization.LocalizeCommandOptionValue("Yes", 4359));
      int only_selected_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("OnlySelectedObjects", 4333), ref only_selected);
      var locked_objects = new OptionToggle(vm.LockedObjects, Localization.LocalizeCommandOptionValue("Hide", 4360), Localization.LocalizeCommandOptionValue("Show", 4361));
      int locked_objects_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("LockedObjects", 4334), ref locked_objects);
      var grid = new OptionToggle(vm.Grid, Localization.LocalizeCommandOptionValue("Hide", 4362), Localization.LocalizeCommandOptionValue("Show", 4363));
      int grid_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("Grid", 4335), ref grid);
      var grid_axes = new OptionToggle(vm.GridAxes, Localization.LocalizeCommandOptionValue("Hide", 4364), Localization.LocalizeCommandOptionValue("Show", 4365));
      int grid_axes_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("GridAxes", 4336), ref grid_axes);
      var margins = new OptionToggle(vm.Margins, Localization.LocalizeCommandOptionValue("Hide", 4366), Localization.LocalizeCommandOptionValue("Show", 4367));
      int margins_index = go.AddOptionToggle(Localization.LocalizeCommandOptionName("Margins", 4337), ref margins);
      int header_index = go.AddOption(Localization.LocalizeCommandOptionName("Header", 4338));
      int footer_index = go.AddOption(Localization.LocalizeCommandOptionName("Footer", 4339));

      while (true)
      {
        GetResult get_result = go.Get();
        CommandLineOption option = go.Option();
        if (get_result == GetResult.Nothing || get_result == GetResult.Cancel || option == null)
          break;

        // Each toggle is true for Show and false for Hide, matching the view model flags it starts
        // from.
        if (option.Index == background_index)
          state.DrawBackground = background.CurrentValue;
        else if (option.Index == background_bitmap_index)
          state.DrawBackgroundBitmap = background_bitmap.CurrentValue;
        else if (option.Index == wallpaper_index)
          state.DrawWallpaper = wallpaper.CurrentValue;
        else if (option.Index == only_selected_index)
          state.OnlySelectedObjects = only_selected.CurrentValue;
        else if (option.Index == locked_objects_index)
          state.DrawLockedObjects = locked_objects.CurrentValue;
        else if (option.Index == grid_index)
          state.DrawGrid = grid.CurrentValue;
        else if (option.Index == grid_axes_index)
          state.DrawGridAxes = grid_axes.CurrentValue;
        else if (option.Index == margins_index)
          state.DrawMargins = margins.CurrentValue;
        else if (option.Index == header_index)
        {
          string header = string.Empty;
          if (RhinoGet.GetString(Localization.LocalizeString("Header Text", 4296), true, ref header) == Result.Success)
            state.Header = header;
        }
        else if (option.Index == footer_index)
        {
          string footer = string.Empty;
          if (RhinoGet.GetString(Localization.LocalizeString("Footer Text", 4297), true, ref footer) == Result.Success)
            state.Footer = footer;
        }

        // Every recorded choice is reapplied after each change, so earlier choices survive view
        // model updates.
        state.Apply(vm);
      }
    }

    // Options chosen on the command line for scripted printing
    private class ScriptedPrintState
    {
      public string PrinterName; // Selects the first printer with this name
      public double? PageWidthMm; // mm; both must be present to apply a paper size
      public double? PageHeightMm;
      public bool? VectorOutput; // true = vector
      public bool? UseLayoutPageSize; // true = PDF page size matches layout size
      public int? ColorMode;	// 0 = DisplayColor; 1 = PrintColor; 2 = BlackWhite
      public double? CalibrateX; // 1 = no correction
      public double? CalibrateY;
      public int? ViewArea; // 0 = Extents; 1 = Viewport; 2 = Window
      /// <summary>
      /// ViewportId and LayoutPages are set so that at most one of them is active; Apply checks
      /// LayoutPages first.
      /// </summary>
      public Guid ViewportId = Guid.Empty; // Empty = unset
      public int[] LayoutPages; // 1-based page numbers; empty = all layouts; null = single layout
      public bool? ScaleToFit;
      public double? Scale; // Model units per paper unit; used when ScaleToFit is not set
      public double? MarginLeftMm; // null = leave that margin unchanged
      public double? MarginRightMm;
      public double? MarginTopMm;
      public double? MarginBottomMm;
      public bool? MatchPatternDefinition; // Line patterns from Rhino definition vs display
      public double? LineWidthScale; // 1 = no scaling
      public double? DefaultLineWidthMm; // 0 = hairline
      public double? PointSizeMm;
      public double? ArrowheadMm;
      public double? TextDotPoints;
      public bool? DrawBackground;
      public bool? DrawBackgroundBitmap;
      public bool? DrawWallpaper;
      public bool? OnlySelectedObjects;
      public bool? DrawLockedObjects;
      public bool? DrawGrid;
      public bool? DrawGridAxes;
      public bool? DrawMargins;
      public string Header;
      public string Footer;

      /// <summary>
      /// Applies the remembered choices on top of the current view model.
      /// Only values that are set are applied.
      /// </summary>
      public void Apply(PrintOptionsViewModel vm)
      {
        // The printer is applied before the page size because ApplyPageSize looks sizes up on
        // vm.SelectedPrinter.
        if (PrinterName is not null)
        {
          // The first printer description whose text matches case-insensitively wins; no match
          // leaves the printer as it was.
          int idx = vm.PrinterDescriptions.FindIndex(d => string.Equals(d.Text, PrinterName, StringComparison.OrdinalIgnoreCase));
          if (idx >= 0)
            vm.PrinterSelectedIndex = idx;
        }
        if (PageWidthMm is not null && PageHeightMm is not null)
          ApplyPageSize(vm, PageWidthMm.Value, PageHeightMm.Value);
        if (VectorOutput is not null)
          vm.VectorOutput = VectorOutput.Value;
        if (UseLayoutPageSize is not null)
          vm.UseLayoutSizeForPdfPageSize = UseLayoutPageSize.Value;
        // A null mode or a value outside 0 to 2 matches no case and leaves the colour setting
        // alone.
        switch (ColorMode)
        {
          case 0:
            vm.DisplayColor = true;
            break;
          case 1:
            vm.PrintColor = true;
            break;
          case 2:
            vm.BlackAndWhite = true;
            break;
        }
        if (CalibrateX is not null)
          vm.ScaleX = CalibrateX.Value;
        if (CalibrateY is not null)
          vm.ScaleY = CalibrateY.Value;
        if (LayoutPages is not null)
          ApplyLayouts(vm);
        else if (ViewportId != Guid.Empty)
        {
          // A specific viewport
          string key = ViewportId.ToString();
          // The view list key is compared with the Guid's string form by exact ordinal equality; a
          // view that is not listed is ignored.
          int viewportIndex = vm.ViewAndLayoutNames.FindIndex(item => item.Key == key);
          if (viewportIndex >= 0)
          {
            vm.MultipleLayouts = false;
            vm.SelectedViewIndex = viewportIndex;
            vm.SingleViewPrint = true;
          }
        }
        switch (ViewArea)
        {
          case 0:
            vm.Extents = true;
            break;
          case 1:
            vm.Viewport = true;
            break;
          case 2:
            vm.Window = true;
            break;
        }
        // When neither ScaleToFit is true nor Scale is set, the plot scale is left unchanged.
        if (ScaleToFit == true)
        {
          vm.PlotScaleSelectedIndex = 1; // scale to fit
        }
        else if (Scale is not null)
        {
          vm.PlotScaleSelectedIndex = 0; // a specific scale
          vm.OnPaperValue = 1.0;
          // With Scale 2, paper in millimeters and model in meters, UnitScale gives 0.001, so 1 mm
          // on paper stands for 0.002 m of model.
          vm.InModelValue = Scale.Value * RhinoMath.UnitScale(vm.OnPaperUnits, vm.InModelUnits); // 1 paper units = scale model units
        }
        // Any one margin switches to custom millimeter margins; margins not set keep their current
        // binding values.
        if (MarginLeftMm is not null || MarginRightMm is not null || MarginTopMm is not null || MarginBottomMm is not null)
        {
          vm.MarginsListSelectedIndex = 0; // use custom margins
          vm.MarginUnitsSelectedIndex = 2; // millimeters
          if (MarginLeftMm is not null)
            vm.MarginLeftBinding = MarginLeftMm.Value;
          if (MarginRightMm is not null)
            vm.MarginRightBinding = MarginRightMm.Value;
          if (MarginTopMm is not null)
            vm.MarginTopBinding = MarginTopMm.Value;
          if (MarginBottomMm is not null)
            vm.MarginBottomBinding = MarginBottomMm.Value;
        }
        if (MatchPatternDefinition is not null)
          vm.MatchPatternDefinition = MatchPatternDefinition.Value;
        if (LineWidthScale is not null)
          vm.WireThickenessScale = LineWidthScale.Value;
        if (DefaultLineWidthMm is not null)
          ApplyDefaultLineWidth(vm, DefaultLineWidthMm.Value);
        if (PointSizeMm is not null)
          vm.PointObjects = PointSizeMm.Value;
        if (ArrowheadMm is not null)
          vm.ArrowHeadSize = ArrowheadMm.Value;
        // A value of 12 points is stored as 1.2.
        if (TextDotPoints is not null)
          vm.TextDotScale = TextDotPoints.Value / 10; // The viewmodel stores 1/10 pt units
        if (DrawBackground is not null)
          vm.BackgroundColor = DrawBackground.Value;
        if (DrawBackgroundBitmap is not null)
          vm.BackgroundBitmap = DrawBackgroundBitmap.Value;
        if (DrawWallpaper is not null)
          vm.Wallpaper = DrawWallpaper.Value;
        if (OnlySelectedObjects is not null)
          vm.OnlySelectedObjects = OnlySelectedObjects.Value;
        if (DrawLockedObjects is not null)
          vm.LockedObjects = DrawLockedObjects.Value;
        if (DrawGrid is not null)
          vm.Grid = DrawGrid.Value;
        if (DrawGridAxes is not null)
          vm.GridAxes = DrawGridAxes.Value;
        if (DrawMargins is not null)
          vm.Margins = DrawMargins.Value;
        if (Header is not null)
          vm.HeaderText = Header;
        if (Footer is not null)
          vm.FooterText = Footer;
      }

      /// <summary>
      /// Leaves the page size alone when there is no selected printer, or when neither a matching
      /// size nor a custom-size entry exists.
      /// </summary>
      private static void ApplyPageSize(PrintOptionsViewModel vm, double widthMm, double heightMm)
      {
        var pages = vm.SelectedPrinter?.PageSizes;
        if (pages is null)
          return;

        // Prefer an existing size with matching dimensions (either orientation)
        int idx = pages.FindIndex(p => !p.IsCustomDimensionInput && SameSize(p, widthMm, heightMm));
        if (idx >= 0)
        {
          vm.PageSizeSelectedIndex = idx;
          // Orientation follows the request, so a square size counts as portrait.
          vm.Portrait = heightMm >= widthMm;
          return;
        }

        // Otherwise enter custom dimensions
        idx = pages.FindIndex(p => p.IsCustomDimensionInput);
        if (idx >= 0)
        {
          vm.PageSizeSelectedIndex = idx;
          // Custom sizes are always entered in millimeters, the unit of the stored width and
          // height.
          vm.CustomPaperSizeUnitsSelectedIndex = 2; // millimeters
          vm.CustomPaperSizeUnitSystem = UnitSystem.Millimeters;
          vm.CustomPaperWidthBinding = widthMm;
          vm.CustomPaperHeightBinding = heightMm;
        }
      }

      private static bool SameSize(RcPageSize page, double widthMm, double heightMm)
      {
        // Sizes are compared in millimeters; an 8.5-inch side becomes 8.5 × 25.4 = 215.9 mm.
        double toMm = RhinoMath.UnitScale(page.Units, UnitSystem.Millimeters);
        double pw = page.Width * toMm;
        double ph = page.Height * toMm;
        // A strict 0.5 mm tolerance, checked in both orientations, so a request of 210 by 297 also
        // matches a size listed as 297 by 210.
        const double tol = .5;
        return (Math.Abs(pw - widthMm) < tol && Math.Abs(ph - heightMm) < tol)
          || (Math.Abs(pw - heightMm) < tol && Math.Abs(ph - widthMm) < tol);
      }

      /// <summary>
      /// For values [-1, 0, 0.25, 0.5] and a request of 0.3, the differences are 0.3, 0.05 and 0.2,
      /// so index 2 is chosen; on a tie the earlier index stays because the test is strict.
      /// </summary>
      private static void ApplyDefaultLineWidth(PrintOptionsViewModel vm, double widthMm)
      {
        // Values are in mm; choose the nearest, skipping negative values
        var values = vm.DefaultLineWidth.Values.ToList();
        int best = -1;
        double bestDiff = double.MaxValue;
        for (int i = 0; i < values.Count; i++)
        {
          if (values[i] < 0)
            continue;
          double diff = Math.Abs(values[i] - widthMm);
          if (diff < bestDiff)
          {
            bestDiff = diff;
            best = i;
          }
        }
        // If every value is negative, the selection is left unchanged.
        if (best >= 0)
          vm.DefaultLineWidthSelectedIndex = best;
      }

      private void ApplyLayouts(PrintOptionsViewModel vm)
      {
        RhinoDoc doc = RhinoDoc.FromRuntimeSerialNumber(vm.DocumentSerialNumber);
        // No document or no layouts means the layout request is dropped without any message.
        List<RhinoPageView> pageViews = doc is not null ? doc.Views.GetPageViews().OrderBy(pv => pv.PageNumber).ToList() : null;
        if (pageViews is null || pageViews.Count == 0)
          return;

        // Empty array = all layouts
        List<RhinoPageView> selected = LayoutPages.Length == 0
          ? pageViews
          : LayoutPages.Where(n => n >= 1 && n <= pageViews.Count).Select(n => pageViews[n - 1]).ToList();
        // Selection is tracked by runtime serial number, so a page requested twice is checked only
        // once.
        var selectedIds = new HashSet<uint>(selected.Select(pv => pv.RuntimeSerialNumber));

        var items = new System.Collections.ObjectModel.ObservableCollection<PageViewItem>();
        var selection = new List<int>();
        for (int i = 0; i < pageViews.Count; i++)
        {
          var pv = pageViews[i];
          bool isSelected = selectedIds.Contains(pv.RuntimeSerialNumber);
          items.Add(new PageViewItem
          {
            PageViewName = pv.PageName,
            PageName = pv.PageName,
            PageNumber = pv.PageNumber + 1, // 1-based
            ViewGuid = pv.MainViewport.Id,
            Checked = isSelected,
            RuntimeSerialNumber = pv.RuntimeSerialNumber
          });
          if (isSelected)
            selection.Add(i);
        }

        vm.PageViewItems = items;
        // For an explicit list the ordered selection keeps the order and any repeats as requested,
        // while an empty list means all layouts.
        vm.OrderedMultipleLayoutPageSelections = LayoutPages.Length == 0
          ? new List<OrderedLayoutPageSelection>() // empty = all layouts
          : selected.Select(pv => new OrderedLayoutPageSelection
            {
              PageViewSerialNumber = pv.RuntimeSerialNumber,
              PageViewGroupId = System.Guid.Empty
            }).ToList();
        vm.SingleViewPrint = false;
        vm.MultipleLayouts = true;
        // If nothing matched, the first layout index is still selected even though no item is
        // checked.
        vm.SelectedLayouts = selection.Count > 0 ? selection : new[] { 0 };
      }
    }

    /// <summary>
    /// Parses "1,2,3", "1,5-7" and similar page lists. Invalid input yields an
    /// empty list.
    /// </summary>
    private static List<int> ParsePageNumbers(string text)
    {
      var pages = new List<int>();
      // Whitespace is removed first, so "1, 5 - 7" is read as "1,5-7"; any other character besides
      // digits, commas and hyphens rejects the whole input.
      string cleaned = new string((text ?? string.Empty).Where(c => !char.IsWhiteSpace(c)).ToArray());
      if (cleaned.Length < 1 || cleaned.Any(c => !char.IsDigit(c) && c != ',' && c != '-'))
        return pages;

      // Holds the start of a pending range, or -1 when the next number stands alone.
      int first_page = -1;
      // Adds a single page or an inclusive range in either direction: 5 to 7 adds 5, 6, 7 and 7 to
      // 5 adds 7, 6, 5.
      void AddPage(int page)
      {
        if (first_page == -1)
        {
          pages.Add(page);
        }
        else if (page > first_page)
        {
          for (int j = first_page; j <= page; j++)
            pages.Add(j);
        }
        else
        {
          for (int j = first_page; j >= page; j--)
            pages.Add(j);
        }
      }

      int start = 0;
      for (int i = 0; i < cleaned.Length; i++)
      {
        char c = cleaned[i];
        if (c == ',')
        {
          if (i > start)
          {
            if (TryParsePageNumber(cleaned.Substring(start, i - start), out int page))
              AddPage(page);
            // A comma ends any pending range.
            first_page = -1;
          }
          start = i + 1;
        }
        else if (c == '-')
        {
          // An invalid range start resets to -1, so the number after the hyphen is added on its
          // own.
          if (i > start)
            first_page = TryParsePageNumber(cleaned.Substring(start, i - start), out int page) ? page : -1;
          start = i + 1;
        }
      }
      // The text after the last separator is handled here because the loop only acts at commas and
      // hyphens; "1,5-7" ends by adding 5 through 7.
      if (start < cleaned.Length && TryParsePageNumber(cleaned.Substring(start), out int last))
        AddPage(last);

      return pages;
    }

    internal static bool TryParsePageNumber(string number, out int page)
    {
      // Accepts 1 through 9999 only; "0", "10000" and numbers too large for an int are all
      // rejected.
      return int.TryParse(number, out page) && page > 0 && page < 10000;
    }

  }
}
