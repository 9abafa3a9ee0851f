/*
 * Command that migrates Rhino settings from a chosen source. In interactive mode it shows the
 * migration dialog. Otherwise it asks for a source on the command line and then asks a second
 * question for that source's detail. It checks that the file or directory exists, copies the
 * choice into a fresh MigrationAssistantViewModel and calls ResolveBackUp. A static constructor
 * also registers a callback that resolves settings files dropped onto the UI through the same view
 * model.
 */
using System;
using Eto.Forms;
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;
using Rhino.Runtime;
using Rhino.UI;
using Command = Rhino.Commands.Command;
using static Commands.Commands.ImportExportSettings.TransferSettingsUtilities;

namespace Commands.Commands.ImportExportSettings
{
  public class OptionsMigrateCommand : Command
  {
    static OptionsMigrateCommand()
    {
      // Nothing happens unless the arguments carry both a "files" string list and a
      // "documentRuntimeSerialNumber" value; the serial number itself is not read further.
      HostUtils.RegisterNamedCallback("Rhino.UI.Internal.TabPanels.NamedCallbacks.OnDropRhsFiles", (s,a)=>{
        if(!a.TryGetStrings("files", out var files)){
          return;
        }
        if(!a.TryGetUnsignedInt("documentRuntimeSerialNumber", out var _)){
          return;
        }
        var viewModel = new MigrationAssistantViewModel
        {
          CurrentSource = MigrationAssistantViewModel.Source.RhsFile,
        };
        // One view model is reused for every dropped file. RhsFilePath is overwritten each time,
        // so each file is resolved in turn and the per-file success flag is discarded. The dialog
        // then receives the view model holding the last file's path.
        foreach(var file in files)
        {
          viewModel.RhsFilePath = file;
          viewModel.ResolveBackUp(RunMode.Interactive, out var _);
        }
        MigrationAssistantDialog.Resolve(viewModel);
      });
    }

    public override string EnglishName => LOC.COMMANDNAME("OptionsMigrate");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      if (mode == RunMode.Interactive)
      {
        // The dialog's own result becomes the command's result, so no success message is printed
        // on this path.
        return new MigrationAssistantDialog(doc).ShowModal(RhinoEtoApp.MainWindowForDocument(doc));

      }
      else
      {
        var dialog = new GetOption();
        dialog.SetCommandPrompt(Localization.LocalizeString("Options Migration", 3652));

        var clv = new CommandLineView(new HeadlessMigrationViewModel());

        // Any result other than Success from the source prompt, such as an escape, ends the
        // command as Cancel rather than Failure.
        if(clv.Run(dialog) != Result.Success)
        {
          return Result.Cancel;
        }
        // Stays empty until a source branch below sets its source and path or version before
        // calling ResolveBackUp.
        MigrationAssistantViewModel viewModel = new();

        if(clv.ViewModel is not HeadlessMigrationViewModel typedViewmodel)
        {
          return Result.Cancel;
        }
        // Starting fresh ends the command as Success without migrating anything or printing the
        // restart message.
        if(typedViewmodel.Source == MigrationAssistantViewModel.Source.NewRhino)
        {
          return Result.Success;
        }
        else if(typedViewmodel.Source == MigrationAssistantViewModel.Source.RhsFile)
        {
          var rhsViewModel = new HeadlessRhsFileViewModel();
          var clv2 = new CommandLineView(rhsViewModel);

          var dialog2 = new GetOption();
          dialog2.SetCommandPrompt(Localization.LocalizeString("Rhino Settings File Path", 3653));

          if(clv2.Run(dialog2) != Result.Success)
          {
            return Result.Cancel;
          }
          // File.Exists returns false for a null or empty path, so a missing entry fails here
          // before the null fallback on the next assignment is needed.
          if (!System.IO.File.Exists(rhsViewModel.RhsFilePath))
          {
            return Result.Failure;
          }
          viewModel.CurrentSource = MigrationAssistantViewModel.Source.RhsFile;
          viewModel.RhsFilePath = rhsViewModel.RhsFilePath is not null ? rhsViewModel.RhsFilePath : "";
          if (!viewModel.ResolveBackUp(mode, out var _))
          {
            return Result.Failure;
          }
        }
        else if (typedViewmodel.Source == MigrationAssistantViewModel.Source.Backup)
        {
          var backDirectoryViewModel = new HeadlessBackupDirectoryViewModel();
          var clv2 = new CommandLineView(backDirectoryViewModel);

          var dialog2 = new GetOption();
          dialog2.SetCommandPrompt(Localization.LocalizeString("Rhino Backup DirectoryPath", 3654));

          if(clv2.Run(dialog2) != Result.Success)
          {
            return Result.Cancel;
          }
          // Directory.Exists likewise returns false for null, so an unset selection ends as
          // Failure.
          if (!System.IO.Directory.Exists(backDirectoryViewModel.CurrentlySelected))
          {
            return Result.Failure;
          }
          viewModel.CurrentSource = MigrationAssistantViewModel.Source.Backup;
          viewModel.ChosenBackUp = backDirectoryViewModel.CurrentlySelected is not null ? backDirectoryViewModel.CurrentlySelected : "";
          if (!viewModel.ResolveBackUp(mode, out _))
          {
            return Result.Failure;
          }
        }
        else if(typedViewmodel.Source == MigrationAssistantViewModel.Source.PreviousVersion)
        {
          var defaultDirViewModel = new HeadlessPreviousVersionFileViewModel();
          var clv2 = new CommandLineView(defaultDirViewModel);

          var dialog2 = new GetOption();
          dialog2.SetCommandPrompt(Localization.LocalizeString("Previous Version", 3655));

          if(clv2.Run(dialog2) != Result.Success)
          {
            return Result.Cancel;
          }
          // Only the directory of the chosen previous version is checked. The view model receives
          // the version value, not the directory.
          if (!System.IO.Directory.Exists(defaultDirViewModel.PreviousVersionInfo.Directory))
          {
            return Result.Failure;
          }
          viewModel.CurrentSource = MigrationAssistantViewModel.Source.PreviousVersion;
          viewModel.ChosenVersion = defaultDirViewModel.PreviousVersionInfo.Version;
          if(!viewModel.ResolveBackUp(mode, out _))
          {
            return Result.Failure;
          }
        }
        // Reached only after the chosen branch's ResolveBackUp succeeds. The true argument is
        // passed along with the message to RhinoApp.WriteLine.
        RhinoApp.WriteLine(Localization.LocalizeString("Settings migrated successfully. Please restart Rhino for this to take full effect.", 3404), true);
        return Result.Success;
      }
    }
  }
}
