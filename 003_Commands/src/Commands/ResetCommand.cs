/*
 * Implements the Reset command: a modal dialog of checkboxes bound to a view model that, once
 * confirmed, restores the window layout, removes toolbar customizations, flags application
 * settings for reset, or performs a factory reset. RunCommand builds the panel and dialog and
 * routes the dialog's Closing and Closed events to the view model, so nothing is changed until the
 * dialog is dismissed. On a successful close, DialogClosing applies the checked options and
 * records whether a restart is needed, and DialogClosed then exits Rhino. A factory reset moves
 * the settings folder into a backup directory, copying rather than moving license-related items
 * and counting them, so the root folder is deleted only when nothing was kept. The panel can also
 * write logs, plug-in, settings and UI files into a zip for support, skipping any entry whose name
 * mentions licenses.
 */
namespace Commands.Commands
{
  using System;
  using System.Collections.Generic;
  using System.ComponentModel;
  using System.IO;
  using System.IO.Compression;
  using System.Linq;
  using System.Runtime.CompilerServices;
  using Eto;
  using Eto.Drawing;
  using Eto.Forms;
  using Command = Rhino.Commands.Command;
  using Rhino;
  using Rhino.ApplicationSettings;
  using Rhino.Commands;
  using Rhino.DocObjects.Tables;
  using Rhino.PlugIns;
  using Rhino.Runtime;
  using Rhino.Runtime.InteropWrappers;
  using Rhino.UI;
  using Rhino.UI.Controls;
  using Rhino.UI.Forms;
  using Rhino.UI.Internal.TabPanels;
  using NamedCallbacks = Rhino.UI.Internal.TabPanels.NamedCallbacks;
  using NewCallbacks = Rhino.UI.Internal.TabPanels.NewCallbacks;
  using WindowLayout = Rhino.UI.Internal.TabPanels.WindowLayout;
  using WindowLayouts = Rhino.UI.Internal.TabPanels.WindowLayouts;

  public class ResetCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("Reset");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Cancel is returned before any panel or view model exists, so an unattended run never sets
      // a reset flag.
      if (RhinoApp.IsRunningBatchMode)
      {
        RhinoApp.WriteLine(EnglishName + " would reset settings and needs confirmation, so it does nothing in a batch run.");
        return Result.Cancel;
      }
      // The panel creates and owns the view model, and the dialog's handlers below are wired to
      // that same instance.
      var panel = new ResetContentPanel(doc);

      var dlg = new CommandDialog();
      dlg.Title = Localization.LocalizeString("Reset Rhinoceros to Defaults", 2404);
      dlg.Resizable = false;
      dlg.AutoSize = true;
      dlg.Content = panel;
      // Closing fires before Closed, which gives DialogClosing the chance to apply options and set
      // the restart flag before DialogClosed reads it.
      dlg.Closing += panel.ViewModel.DialogClosing;
      dlg.Closed += panel.ViewModel.DialogClosed;
      // The returned result is whatever the dialog holds at close, which DialogClosing lowers to
      // Nothing when no option is checked.
      return dlg.ShowModal(RhinoEtoApp.MainWindow);
    }

    internal class ResetContentPanel : RhinoDialogTableLayout
    {
      public ResetViewModel ViewModel { get; }

      public ResetContentPanel(RhinoDoc doc)
        : base(false)
      {
        this.ViewModel = new ResetViewModel(doc);

        // The first three boxes pass true, so their Enabled state follows EnableMinorOptions and
        // greys out while factory reset is checked; the factory reset box passes false and stays
        // enabled.
        this.Rows.Add(NewCheckBox(Localization.LocalizeString("Restore default window layout", 2408), true, Binding.Property(ViewModel, m => m.RestoreWindowLayout)));
        this.Rows.Add(NewCheckBox(Localization.LocalizeString("Delete toolbar customizations", this, 2286), true, Binding.Property(ViewModel, m => m.DeleteToolBarCustomizations)));
        this.Rows.Add(NewCheckBox(Localization.LocalizeString("Restore default Rhino application settings", this, 2287), true, Binding.Property(ViewModel, m => m.RestoreDefaultRhinoApplicationSettings)));
        this.Rows.Add(NewCheckBox(Localization.LocalizeString("Factory reset, includes all of the options above", 2419), false, Binding.Property(ViewModel, m => m.FactoryReset)));

        // Button to create zip file
        var button = new Button()
        {
          Text = Localization.LocalizeString("Save settings for support...", 2569),
          ToolTip = Localization.LocalizeString("Create a compressed (zipped) file to send to technical support", 2420)
        };
        button.Click += (s, e) =>
        {
          // ParentWindow can be null here; SaveSettingsForSupport then falls back to the main
          // window, or to no owner on macOS.
          ViewModel.SaveSettingsForSupport(this.ParentWindow);
        };
        // An empty label adds a blank row as spacing above the button.
        this.Rows.Add(new Label() { Text = "" });
        this.Rows.Add(button);

        // BindDataContext in NewCheckBox resolves against this DataContext, so the Enabled
        // bindings work only once it is set; the Checked bindings go directly to the view model.
        this.DataContext = this.ViewModel;
      }

      /// <summary>
      /// Builds one option row: Checked is bound two-way to the given view model property and, when
      /// bindEnabled is true, Enabled follows EnableMinorOptions through the DataContext.
      /// </summary>
      CheckBox NewCheckBox(string text, bool bindEnabled, DirectBinding<bool?> checkedBinding)
      {
        var checkbox = new CheckBox() { Text = text };
        checkbox.CheckedBinding.Bind(checkedBinding);
        if (bindEnabled)
          checkbox.BindDataContext(c => c.Enabled, (ResetViewModel m) => m.EnableMinorOptions);
        return checkbox;
      }
    }

    internal class ResetViewModel : ViewModel
    {
      public ResetViewModel(RhinoDoc doc)
      {
        // ContainersXml is a full path compared by whole name in ExcludeFile, while the four
        // strings below start with a separator, so EndsWith matches only a whole last path
        // segment: "...\ra_cache.txt" matches, "...\xra_cache.txt" does not.
        ContainersXml = WindowLayoutFile.GetFileName(false);
        LicenseCacheFile = $"{Path.DirectorySeparatorChar}ra_cache.txt";
        LicensesDirectory1 = $"{Path.DirectorySeparatorChar}License Manager";
        LicensesDirectory2 = $"{Path.DirectorySeparatorChar}keypairs";
        MacPlugInsDirectory = $"{Path.DirectorySeparatorChar}MacPlugIns";
        Document = doc;
      }

      public RhinoDoc Document { get; }

      /// <summary>
      /// Acts only when the dialog is closing with Success; any other result closes without
      /// touching settings.
      /// </summary>
      public void DialogClosing(object sender, CancelEventArgs e)
      {
        if (sender is CommandDialog dialog && dialog.Result == Result.Success)
        {
          // With no option checked, the result becomes Nothing so the command reports that no work
          // was done.
          if (NothingIsChecked)
          {
            dialog.Result = Result.Nothing;
          }
          else
          {
            OnApply(dialog);
            if (RestartRequired)
            {
              MessageBox.Show(dialog, Localization.LocalizeString("You must restart Rhino to finish resetting", 2570), Localization.LocalizeString("Reset Rhinoceros", this, 2290));
              // Exiting is deferred to DialogClosed, which runs after the dialog has finished
              // closing.
              _restartRequired = true;
            }
          }
        }
      }

      bool _restartRequired;

      public void DialogClosed(object sender, EventArgs e)
      {
        if (_restartRequired)
        {
          RhinoApp.Exit();
        }
      }

      void OnApply(Control parent)
      {
        // Restoring the layout can mark the document modified; the flag is cleared afterward only
        // if it was clear before, so real unsaved edits still count as modified.
        var hadChanges = Document.Modified;

        // When factory reset is checked, the three individual options are not consulted;
        // DoFactoryReset sets the settings and toolbar flags itself.
        if (_factoryReset)
          DoFactoryReset();
        else
        {

          if (_restoreWindowLayout)
          {
            WindowLayouts.Default.Restore(Document, parent, true);
          }
          if (_deleteToolBarCustomizations)
          {
            DeleteCusomizationFiles();
          }
          if (_restoreDefaultRhinoApplicationSettings)
          {
            SetResetSettingsFlags();
          }
        }
        if (Document.Modified && !hadChanges)
          Document.Modified = false;
      }

      /// <summary>
      /// Counts of items kept in place during a factory reset; the root settings directory is
      /// deleted only when both stay at zero.
      /// </summary>
      int _filesExcluded = 0;
      int _directoriesExcluded = 0;

      void DoFactoryReset()
      {
        try
        {
          // Counters are zeroed per run so exclusions from DeleteCusomizationFiles or an earlier
          // reset do not block deleting the root.
          _directoriesExcluded = _filesExcluded = 0;

          // Marks settings so this session does not write them back on exit, which is why Reset
          // then requires a restart.
          SetResetSettingsFlags();

          // reset commmands options
          UnsafeNativeMethods.CRhCommandsCallbacks_SetResetSettings(true);

          // remove customizations
          NamedCallbacks.SetDeleteToolBarCustomizationsFlag();
          // Both toolbar systems get the delete flag, so whichever one is active drops its
          // customizations.
          NewCallbacks.SetDeleteToolBarCustomizationsFlag();

          if (HostUtils.RunningOnWindows)
          {
            // reset theme to Windows
            AdvancedSettings.SetDarkModeToSystemValue();
          }
          // reset any other changes made to legacy Panels
          Service.FactoryResetSettings();

          // backup old settings
          ImportExportSettings.TransferSettingsUtilities.TryCreateBackUp(out var backupDir, out _);
          // backupDir from TryCreateBackUp is the move destination below; when it comes back empty
          // the settings are neither moved nor deleted.
          ImportExportSettings.TransferSettingsUtilities.EnsureMaximumBackupDirectoryCount();
          // try and save the installed plist to the backup directory
          if (!String.IsNullOrEmpty(PathToSettingsPlist))
          {
            // Copy failures are swallowed so a missing or locked plist does not stop the move that
            // follows.
            try
            {
              File.Copy(PathToSettingsPlist, Path.Combine(backupDir, Path.GetFileName(PathToSettingsPlist)));
            }
            catch
            {
              // ignore all copy errors
            }
          }

          // The count is reset at the start of this method and raised by ExcludeFile and
          // ExcludeDirectory while the settings are moved to the backup, so the root settings
          // directory is deleted only when the move succeeded and nothing was kept.
          if (!string.IsNullOrEmpty(backupDir) && MoveDirectoryContent(RootSettingsDirectory, backupDir) && _directoriesExcluded + _filesExcluded < 1) // no excluded files and directories means that everything was moved and root directory can be deleted
            DeleteDirectory(RootSettingsDirectory);
        }
        catch (Exception ex)
        {
          // Any exception ends the remaining steps but is only logged, so DialogClosing still
          // shows the restart prompt.
          TabPanelUtilities.DumpException(ex);
        }
      }

      /// <summary>
      /// Trailing separators are trimmed so Path.Combine and Substring work: "C:\Data\" becomes
      /// "C:\Data" (7 chars), and "C:\Data\logs\a.log".Substring(8) gives "logs\a.log".
      /// </summary>
      static string RootSettingsDirectory => FileSettings.GetDataFolder(true).TrimEnd('\\', '/');

      /// <summary>
      /// Asks for a zip path, defaulting to the desktop, saves current settings to disk, and writes
      /// the support archive, reporting success on the command line and failure in a message box.
      /// </summary>
      public void SaveSettingsForSupport(Control parent)
      {
        var saveDialog = new SaveFileDialog
        {
          Title = Localization.LocalizeString("Settings File Location", this, 2421),
          Directory = new Uri(Environment.GetFolderPath(Environment.SpecialFolder.Desktop)),
          // Version string has periods in it and File.Exists is not falling for them as file extension separators.
          // Common solution of using Path.GetFileNameWithoutExtension gives predictably wrong result... just hard code.
          FileName = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Desktop), Localization.LocalizeString("RhinoSettingsForSupport.zip", this, 2422))
        };
        saveDialog.Filters.Add(new FileFilter(Localization.LocalizeString("Compressed (zipped) Folder (.zip)", this, 2423), new[] { ".zip" }));
        saveDialog.CurrentFilterIndex = 0;

        // The owner is parent if it is a Window, else its parent window, else the main window; on
        // macOS the dialog is shown with no owner.
        var relative = parent as Window ?? parent?.ParentWindow;
        if (HostUtils.RunningOnOSX)
          relative = null;
        else
          relative = relative ?? RhinoEtoApp.MainWindow;

        if (saveDialog.ShowDialog(relative) == DialogResult.Ok)
        {
          // make sure extension is valid
          string filename = saveDialog.FileName;
          // A name without the extension gets it appended: "report" becomes "report.zip", while
          // "report.ZIP" is kept as typed.
          if (!filename.EndsWith(".zip", StringComparison.OrdinalIgnoreCase))
            filename += ".zip";

          // Writes settings out first so the zipped files reflect the current session.
          OptionsExportCommand.SavePertinentSettingsBeforeExport(Document);
          if (CreateTechSupportZipFile(filename))
          {
            RhinoApp.WriteLine(
              Localization.LocalizeString("Settings to compressed (zipped) file\n{0}", this, 2424),
              filename);
          }
          else
          {
            MessageBox.Show(relative,
              string.Format(Localization.LocalizeString("Error creating compressed (zipped) file\n{0}", this, 2425), filename),
              Localization.LocalizeString("Error Creating compressed (zipped) File", this, 2426));
          }
        }
      }

      /// <summary>
      /// Opening in Create mode fails on an existing file, so any old archive is deleted first; any
      /// exception is logged and reported as false.
      /// </summary>
      internal static bool CreateTechSupportZipFile(string filename)
      {
        try
        {
          if (File.Exists(filename))
            DeleteFile(filename);

          using (var zip = ZipFile.Open(filename, ZipArchiveMode.Create))
          {
            // The filter is a substring match on the file name, not a true extension check, so
            // "a.log.old" in logs also qualifies.
            AddFilesToZip(zip, "logs", ".log");
            AddFilesToZip(zip, "Plug-ins", ".xml");
            AddFilesToZip(zip, "settings", ".xml");
            AddFilesToZip(zip, "UI", ".rui");
          }
          return true;
        }
        catch (Exception ex)
        {
          TabPanelUtilities.DumpException(ex, true);
          return false;
        }
      }

      /// <summary>
      /// Adds every file under the given subfolder of the settings directory, at any depth, whose
      /// name contains the filter, using its path relative to the settings root as the entry name.
      /// </summary>
      static void AddFilesToZip(ZipArchive zipfile, string subdirectory, string allowedFilenameFilter)
      {
        var dataFolder = RootSettingsDirectory;
        var logFiles = GetFilesForDirectory(new DirectoryInfo(Path.Combine(dataFolder, subdirectory)));
        foreach (var file in logFiles)
        {
          if (string.IsNullOrEmpty(allowedFilenameFilter)
            || file.Name.IndexOf(allowedFilenameFilter, StringComparison.OrdinalIgnoreCase) >= 0)
          {
            // remove the settings path and then convert the file delimiters to a forward slashes. :|
            var entryName = file.FullName.Substring(dataFolder.Length + 1);
            // Zip entry names use forward slashes, so "logs\a.log" becomes "logs/a.log".
            entryName = entryName.Replace(@"\", "/");

            // exclude files with names "rhino_license.dat", "ra_cache.txt"
            if (entryName.IndexOf("license", StringComparison.OrdinalIgnoreCase) >= 0 || entryName.IndexOf("ra_cache", StringComparison.OrdinalIgnoreCase) >= 0)
              continue;
            // The check above runs on the relative path, so a folder whose name contains "license"
            // excludes all of its files.
            zipfile.CreateEntryFromFile(file.FullName, entryName);
          }
        }
      }

      /// <summary>
      /// Returns the files of a directory followed by those of each subdirectory, depth first; a
      /// missing directory yields an empty sequence rather than an exception.
      /// </summary>
      static IEnumerable<FileInfo> GetFilesForDirectory(DirectoryInfo directory)
      {
        if (!directory.Exists)
          return Enumerable.Empty<FileInfo>();

        var files = new List<FileInfo>(directory.GetFiles());
        foreach (var subdirectory in directory.GetDirectories())
          files.AddRange(GetFilesForDirectory(subdirectory));

        return files;
      }

      #region File and Directory Methods

      // move directory recursively 
      // https://msdn.microsoft.com/en-us/library/system.io.directory.move(v=vs.110).aspx
      bool MoveDirectoryContent(string source, string destination)
      {
        // Files matched by ExcludeFile are copied, so the original stays and the backup still gets
        // a copy; every other file is moved, and any exception makes the whole call return false.
        try
        {
          var files = Directory.GetFiles(source);
          foreach (var file in files)
          {
            // preserve excludes
            if (ExcludeFile(file, false))
            {
              // Overwrite is true, so a file of the same name already in the backup is replaced.
              File.Copy(file, Path.Combine(destination, Path.GetFileName(file)), true);
            }
            else
            {
              MoveFile(file, destination);
            }
          }

          var directories = Directory.GetDirectories(source);
          foreach (var dir in directories)
          {
            // make destination subdirectory
            var dirTarget = Path.Combine(destination, Path.GetFileName(dir));
            // The target subdirectory is created before either branch, because both copy and move
            // write into it.
            Directory.CreateDirectory(dirTarget);

            if (ExcludeDirectory(dir))
            {
              // Excluded directories are copied and left in place; ExcludeDirectory has already
              // raised the count, which keeps the root from being deleted.
              CopyDirectoryContent(dir, dirTarget);
            }
            else
            {
              MoveDirectoryContent(dir, dirTarget);
              // DeleteDirectory deletes recursively and logs its own errors, so a failure here
              // does not stop the loop over the remaining directories.
              DeleteDirectory(dir);
            }
          }

          return true;
        }
        catch (Exception ex)
        {
          TabPanelUtilities.DumpException(ex);
          return false;
        }
      }

      // Copy directory recursively
      void CopyDirectoryContent(string dir, string destination)
      {
        // Copies everything with overwrite and applies no exclusion checks; an exception logs and
        // stops copying at that level and below.
        try
        {
          var files = Directory.GetFiles(dir);
          foreach (var file in files)
          {
            // Copy files to destination
            File.Copy(file, Path.Combine(destination, Path.GetFileName(file)), true);
          }
          var directories = Directory.GetDirectories(dir);
          foreach (var subDir in directories)
          {
            // make destination subdirectory
            var subDirTarget = Path.Combine(destination, Path.GetFileName(subDir));
            Directory.CreateDirectory(subDirTarget);

            CopyDirectoryContent(subDir, subDirTarget);
          }
        }
        catch (Exception ex)
        {
          TabPanelUtilities.DumpException(ex);
        }
      }

      string ContainersXml { get; }
      string LicenseCacheFile { get;  }

      bool ExcludeDirectory(string path)
      {
        // An empty path counts as excluded; each call that matches raises the directory count, so
        // it is called once per directory.
        var exclude = String.IsNullOrEmpty(path) || path.EndsWith(LicensesDirectory1, StringComparison.OrdinalIgnoreCase) || path.EndsWith(LicensesDirectory2, StringComparison.OrdinalIgnoreCase) || path.EndsWith(MacPlugInsDirectory, StringComparison.OrdinalIgnoreCase);
        if (exclude)
          _directoriesExcluded++;
        return exclude;
      }

      string LicensesDirectory1 { get; }
      string LicensesDirectory2 { get; }
      string MacPlugInsDirectory { get; }

      // remove directory 
      // https://msdn.microsoft.com/en-us/library/system.io.directory.delete(v=vs.110).aspx
      void DeleteDirectory(string path)
      {
        try
        {
          // The recursive flag removes the directory together with everything left inside it.
          Directory.Delete(path, true);
        }
        catch (Exception ex)
        {
          TabPanelUtilities.DumpException(ex);
        }
      }

      // move file
      void MoveFile(string source, string destinationDirectory)
      {
        try
        {
          var destination = Path.Combine(destinationDirectory, Path.GetFileName(source));
          // File.Delete does not throw when the file is absent, and clearing the destination first
          // is what lets File.Move succeed when the backup already has that name.
          File.Delete(destination);
          File.Move(source, destination);
        }
        catch (Exception ex)
        {
          TabPanelUtilities.DumpException(ex);
        }
      }

      // Removing settings file.
      // https://msdn.microsoft.com/en-us/library/system.io.file.delete(v=vs.110).aspx
      static void DeleteFile(string fileName)
      {
        try
        {
          File.Delete(fileName);
        }
        catch (Exception ex)
        {
          TabPanelUtilities.DumpException(ex);
        }
      }

      #endregion

      #region Factory Reset Methods

      /// <summary>
      /// Shared by the single option and the factory reset: it requests clearing of stored window
      /// positions and blocks writing Rhino's settings for the rest of this session.
      /// </summary>
      void SetResetSettingsFlags()
      {
        // clear the window layout positions that are stored in the plist
        UnsafeNativeMethods.CRhCommandsCallbacks_SetResetWindowPositions(true);

        // this flag prevents writing settings out for this app instance
        var settings = PlugIn.GetPluginSettings(RhinoApp.CurrentRhinoId, true, false);
        // The settings object may be null, in which case only the window-position flag is set.
        if (settings != null)
          settings.ResettingDontWrite = true;
      }

      /// <summary>
      /// Removes toolbar customizations: it clears the stored tab panel settings, flags both
      /// toolbar systems, resets dark mode to the system value, and deletes customization files.
      /// </summary>
      void DeleteCusomizationFiles()
      {
        try
        {
          // remove folder before resetting to prevent xml customizations from persisting on panel close.
          TabPanelSettings.Settings.DeleteChild(TabPanelSettings.SettingsKey);

          NamedCallbacks.SetDeleteToolBarCustomizationsFlag();
          NewCallbacks.SetDeleteToolBarCustomizationsFlag();

          // reset theme to the system setting
          AdvancedSettings.SetDarkModeToSystemValue();

          // delete toolbar customization files
          var folder = TabPanelUtilities.GetRoamingProfileFolder(true, false);
          if (!string.IsNullOrEmpty(folder) && Directory.Exists(folder))
          {
            // remove all files in folder for better behaviour after reset & open the toolbar customization dialog
            // e.g. these files can contain "modified" flags that should be removed after performing a reset (RH-59843)
            var files = Directory.GetFiles(folder);
            if (files != null)
            {
              foreach (var file in files)
              {
                // The window layout file is protected only while the layout is not being restored,
                // so restoring it lets that file be deleted too; license files are always kept.
                if (!ExcludeFile(file, !_restoreWindowLayout))
                {
                  DeleteFile(file);
                }
              }
            }
          }

          // With the new toolbars in use, their UI folder under the settings directory is removed
          // as a whole.
          if (ToolbarSettings.UseNewToolbars)
          {
            // Remove the "new" toolbar customizations
            var newtoolbarsDirectory = Path.Combine(FileSettings.GetDataFolder(true), "UI");
            DeleteDirectory(newtoolbarsDirectory);
          }

        }
        catch (Exception ex)
        {
          TabPanelUtilities.DumpException(ex);
        }

      }

      /// <summary>
      /// Returns true for an empty name, for the layout file when asked, and for names ending in
      /// the license cache segment or ".lic"; each true result raises the file count.
      /// </summary>
      bool ExcludeFile(string fileName, bool includeContainersXml)
      {
        var test = string.IsNullOrEmpty(fileName)
          || (includeContainersXml && ContainersXml.Equals(fileName, StringComparison.OrdinalIgnoreCase))
          || fileName.EndsWith(LicenseCacheFile, StringComparison.OrdinalIgnoreCase)
          || fileName.EndsWith(".lic", StringComparison.OrdinalIgnoreCase);
        if (test)
          _filesExcluded++;
        return test;
      }

      /// <summary>
      /// The backing fields are plain bool, so RestoreWindowLayout is never null; this is true only
      /// when every box is unchecked.
      /// </summary>
      bool NothingIsChecked => RestoreWindowLayout?.Equals(false) == true && !RestartRequired;

      /// <summary>
      /// Every option except restoring the window layout needs a restart, because each one stops
      /// settings from being written for this session.
      /// </summary>
      bool RestartRequired => DeleteToolBarCustomizations == true ||
                              RestoreDefaultRhinoApplicationSettings == true ||
                              FactoryReset == true;

      #endregion

      #region properties

      /// <summary>
      /// True only while factory reset is unchecked, which re-enables the three minor checkboxes.
      /// </summary>
      public bool EnableMinorOptions => FactoryReset?.Equals(false) == true;

      /// <summary>
      /// A null from a three-state checkbox is stored as false, and EnableMinorOptions change is
      /// announced only when the stored value actually changed.
      /// </summary>
      protected bool SetCheckProperty(bool? value, ref bool member, [CallerMemberName] string propertyName = null)
      {
        if (SetProperty(value ?? false, ref member, propertyName))
          RaisePropertyChanged(nameof(EnableMinorOptions));
        return true;
      }

      public bool? RestoreWindowLayout
      {
        get { return _restoreWindowLayout; }
        set { SetCheckProperty(value, ref _restoreWindowLayout); }
      }
      bool _restoreWindowLayout;

      public bool? DeleteToolBarCustomizations
      {
        get { return _deleteToolBarCustomizations; }
        set { SetCheckProperty(value, ref _deleteToolBarCustomizations); }
      }
      bool _deleteToolBarCustomizations;

      public bool? RestoreDefaultRhinoApplicationSettings
      {
        get { return _restoreDefaultRhinoApplicationSettings; }
        set { SetCheckProperty(value, ref _restoreDefaultRhinoApplicationSettings); }
      }
      bool _restoreDefaultRhinoApplicationSettings;

      public bool? FactoryReset
      {
        get { return _factoryReset; }
        set
        {
          // Same pattern as SetCheckProperty; toggling this raises EnableMinorOptions, which greys
          // or enables the other three boxes through their bindings.
          if (SetProperty(value ?? false, ref _factoryReset))
            RaisePropertyChanged(nameof(EnableMinorOptions));
        }
      }
      bool _factoryReset;

      /// <summary>
      /// Static cache shared by all instances: null means the native query has not run yet, and an
      /// empty string means it reported no plist, so the query runs at most once per process.
      /// </summary>
      static string _pathToPlist;

      string PathToSettingsPlist
      {
        get
        {
          if (_pathToPlist == null)
          {
            using (var sh = new StringHolder())
            {
              _pathToPlist = UnsafeNativeMethods.RHC_PathToSettingsPlist(sh.NonConstPointer())
                ? sh.ToString()
                : String.Empty;
            }
          }
          return _pathToPlist;
        }
      }
      #endregion
    }
  }
}
