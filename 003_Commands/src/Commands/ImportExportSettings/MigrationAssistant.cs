#pragma warning disable CA1416

using Eto.Drawing;
using Eto.Forms;
using Newtonsoft.Json;
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;
using Rhino.UI;
using Rhino.UI.Internal.TabPanels;
using Rhino.UI.Internal.TabPanels.Controls;
using Rhino.UI.Controls;
using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using Yak;

namespace Commands.Commands.ImportExportSettings
{
    /// <summary>
    /// Page that allows the user to select a back up to overwrite their
    /// current data directory.
    /// </summary>
    sealed class BackUpPage : MigrationWizardPage
    {
        public BackUpPage(MigrationWizardPage previous, object context) : base(previous)
        {
            DataContext = context;
            InitMultiSelectionLayout(Model.AvailableBackUps, CreateToggle, "Choose a backup to restore from".Localize());
        }

        StackLayout CreateToggle(string backup)
        {
            // If the date cannot be parsed, date keeps its default value and the label shows that
            // instead.
            TryGetData(new DirectoryInfo(backup).Name, out var date);
            var icon = new ImageToggleButton
            {
                Image = (Image)Rhino.Resources.Assets.Rhino.Eto.Icons.TryGet(Rhino.Resources.ResourceIds.RhinoLogoV9Svg, new Size(48, 48), HostUtils.RunningInDarkMode),
                Width = 64,
                Height = 64,
                IncludeBorder = true,
                Cursor = Cursors.Pointer,
                ToolTip = string.Format("Backup from {0}".Localize(), backup),
                Checked = false
            };

            // Clicking a button only sets ChosenBackUp; the binding below then checks the button
            // whose backup matches and clears all the others, so only one is ever checked.
            icon.Click += (_, _) => Model.ChosenBackUp = backup;
            icon.CheckedBinding.BindDataContext(Binding.Property<MigrationAssistantViewModel, string>(vm => vm.ChosenBackUp)
                .Convert(v => v == backup, null)
                .ToBool(true, false));

            var date_label = new Label
            {
                Text = $"{date.ToLongDateString()}\n{date.ToShortTimeString()}",
                TextAlignment = TextAlignment.Center,

            };

            return new StackLayout
            {
                Orientation = Orientation.Vertical,
                Items = { icon, date_label },
                HorizontalContentAlignment = HorizontalAlignment.Stretch,
                VerticalContentAlignment = VerticalAlignment.Stretch,
                Padding = new Padding(4),
                Spacing = 4
            };
        }

        bool TryGetData(string backup, out DateTime date)
        {
            return TransferSettingsUtilities.TryGetBackUpDirectoryDate(backup, out date);
        }

        internal override bool CanAdvanceToNextPage() => Directory.Exists(Model.ChosenBackUp);
        internal override NewWizardPage GetNextPage() => new ProgressPage(this, DataContext);
    }



    // Same layout as the backup page, with a single file picker
    sealed class RhsFilePage : MigrationWizardPage
    {

        public RhsFilePage(MigrationWizardPage previous, object context) : base(previous)
        {
            DataContext = context;
            // The one-item list only lets this page reuse the multi-selection layout for a single
            // picker; the value of the item is ignored.
            InitMultiSelectionLayout(new List<int> { 0 }, CreatePicker, 
                "Choose a Rhino Settings File to migrate from".Localize());
        }

        private StackLayout CreatePicker(int _)
        {
            var picker = new FilePicker
            { 
                Title = "Choose rhino settings file".Localize(),
                Width = 300,
                Filters = { new FileFilter("Rhino settings file".Localize(), ".rhsettings") },
                CurrentFilterIndex = 0
            };

            picker.BindDataContext(p => p.FilePath, (MigrationAssistantViewModel vm) => vm.RhsFilePath);

            return new StackLayout { Items = { picker } };
        }

        internal override bool CanAdvanceToNextPage() => File.Exists(Model.RhsFilePath);
        internal override NewWizardPage GetNextPage() => new ProgressPage(this, DataContext);
    }

    /// <summary>
    /// Page that displays the progress of a long running migration.
    /// </summary>
    sealed class ProgressPage : MigrationWizardPage
    {
        ProgressBar Progress { get; } = new ProgressBar
        {
            MinValue = 0,
            MaxValue = 100,
            Value = 0,
            Indeterminate = true
        };

        /// <summary>
        /// The previous page is not passed on, so there is no way to step back once the migration
        /// has started.
        /// </summary>
        public ProgressPage(MigrationWizardPage a, object context) : base(null)
        {
            DataContext = context;
            InitLayout();
        }

        void InitLayout()
        {
            Padding = 12;
            StackLayout layout = new()
            {
                Orientation = Orientation.Vertical,
                Padding = 8,
                VerticalContentAlignment = VerticalAlignment.Top,
                HorizontalContentAlignment = HorizontalAlignment.Center,
            };
            layout.Items.Add(
                new Label
                {
                    Text = "Rhino is migrating your data".Localize(),
                    TextAlignment = TextAlignment.Center
                }
            );
            layout.Items.Add(Progress);
            Content = layout;
        }

        internal override bool CanAdvanceToNextPage() => false;

        protected override void OnShown(EventArgs e)
        {
            MigrationAssistantDialog.Resolve(Model);
            // Resolve runs synchronously inside OnShown, so the window closes only after the
            // migration finishes; the progress bar stays indeterminate the whole time.
            ParentWindow?.Close();
        }

    }

    /// <summary>
    /// Abstract class that represents a particular page in the migration process.
    /// </summary>
    abstract class MigrationWizardPage : NewWizardPage
    {
        public MigrationWizardPage(MigrationWizardPage previousPage) : base(previousPage){}

        /// <summary>
        /// Helper function to easily create pages where you want the user to
        /// select a single item from a horizontal scrollable list of different layouts.
        /// </summary>
        protected void InitMultiSelectionLayout<TThing>(List<TThing> items, Func<TThing, StackLayout> getItem, 
            string text)
        {
            var pad = new Size(0, 8);

            var label = new Label
            {
                Text = text,
                TextAlignment = TextAlignment.Center,
                VerticalAlignment = VerticalAlignment.Center,
            };

            var layout = new DynamicLayout();
            layout.BeginVertical(null, pad);
            layout.AddSeparateRow(null, null, true, true, new Control[] { label });
            layout.AddSeparateRow(null, pad, true, false, new Control[] { GetLayouts(items, getItem) });
            layout.AddSpace(true, true);
            layout.EndVertical();
            Content = layout;
        }
        Scrollable GetLayouts<TThing>(List<TThing> things, Func<TThing, StackLayout> getItem)
        {
            var container = new Scrollable
            {
                Border = BorderType.None,
                ExpandContentWidth = true,
                ExpandContentHeight = false,
                ScrollPosition = new Point(0, 0)
            };

            var row = new StackLayout { Orientation = Orientation.Horizontal, Spacing = 12 };
            // Null items on both ends act as flexible spacers that center the row of choices.
            row.Items.Add(null);
            for (int i = 0; i < things.Count; i++)
            {
                var itemLayout = getItem(things[i]);
                row.Items.Add(itemLayout);
            }
            row.Items.Add(null);
            container.Content = row;
            return container;
        }
        protected MigrationAssistantViewModel Model
        {
            get
            {
                // If no view model has been set, a new one is created and stored, so later reads
                // return the same instance.
                if (DataContext is MigrationAssistantViewModel m)
                    return m;
                var vm = new MigrationAssistantViewModel();
                DataContext = vm;
                return vm;
            }
        }

        /// <summary>
        /// A page has a next page only when GetNextPage returns one; the base returns null, so the
        /// base never advances.
        /// </summary>
        internal override bool HasNextPage() => GetNextPage() is not null;
        internal override bool CanAdvanceToNextPage() => false;
        internal override NewWizardPage GetNextPage() => null;
    }

    /// <summary>
    /// View model that maintains the state of the migration process.
    /// </summary>
    sealed class MigrationAssistantViewModel : SimpleViewModel
    {
        /// <summary>
        /// Sources that migration data can be sourced from.
        /// </summary>
        public enum Source
        {
            /// <summary>
            /// Do not import legacy settings, start fresh.
            /// </summary>
            NewRhino    = 0,
            /// <summary>
            /// Grab settings from a previous version installation of Rhino.
            /// </summary>
            PreviousVersion = 1,
            /// <summary>
            /// Decompress a .rhsettings file into the new data directory.
            /// </summary>
            RhsFile     = 2,
            /// <summary>
            /// Migrate from a previous settings backup.
            /// </summary>
            Backup      = 3
        }
        /// <summary>
        /// This type corresponds to a single element in the initial options tab of the wizard.
        /// </summary>
        public record struct MigrationSource(Source Migration, string Text) : IListItem
        {
            public readonly string Key => Migration.ToString();
        }
        /// <summary>
        /// Global record of the earliest version we support migrating from.
        /// </summary>
        public static int EARLEST_VERSION => HostUtils.RunningOnOSX ? 8 : 7;

        /// <summary>
        /// Underlying document that the new user interface state will be serialized to.
        /// </summary>
        public RhinoDoc Doc { get; set; }
        /// <summary>
        /// Absolute path to the users .rhsettings file.
        /// </summary>
        public string RhsFilePath { get => _rhsFilePath; set {_rhsFilePath = value; RaisePropertyChanged(); } }
        string _rhsFilePath = string.Empty;
        /// <summary>
        /// List of previous back up directories that the use could use to roll back
        /// to.
        /// </summary>
        public List<string> AvailableBackUps { get; } = new List<string>();
        /// <summary>
        /// Name of the directory where the back up is contained.
        /// </summary>
        public string ChosenBackUp { 
            // When no backup has been picked, this falls back to the last entry of
            // AvailableBackUps, so the restore page opens with that one already checked; with no
            // backups found it returns null and Directory.Exists then refuses to advance.
            get => string.IsNullOrEmpty(_chosenBackUp) ? AvailableBackUps.LastOrDefault() : _chosenBackUp; 
            set {_chosenBackUp = value; RaisePropertyChanged(); } 
        }
        string _chosenBackUp = string.Empty;
        /// <summary>
        /// List of version numbers corresponding to previous versions of Rhino 
        /// that we can read settings files from.
        /// </summary>
        public List<int> PreviousVersions { get; } = new List<int>();
        /// <summary>
        /// What version number is the user migrating from.
        /// </summary>
        public int ChosenVersion { get => _chosenVersion; set {_chosenVersion = value; RaisePropertyChanged(); } }
        int _chosenVersion;
        /// <summary>
        /// Represents highest non-zero version number in <see cref="PreviousVersions"/> 
        /// we found settings and plugin data on the user's device, 0 if
        /// we did not find any following through our discovery process.
        /// </summary>
        public int FromVersion { get; }
        /// <summary>
        /// List of sources available to the user to migrate data from.
        /// </summary>
        public List<MigrationSource> Sources { get; } = 
            new List<MigrationSource> { 
                new (Source.NewRhino, "Start fresh, do not import any data".Localize()),
                // we know we can import from a .rhsettings file
                new (Source.RhsFile, string.Format("Import settings from a {0} file".Localize(), ".rhsettings")),
            };
        /// <summary>
        /// Index of the users current source selection.
        /// </summary>
        public int CurrentSourceIndex { 
            get
            {
                for (int i = 0; i < Sources.Count; ++i) {
                    if (Sources[i].Migration == CurrentSource) {
                        return i;
                    }
                }
                // -1 means CurrentSource is not in Sources, for example Backup when no backups
                // were found.
                return -1;
            }
            set 
            {
                // Out-of-range indices are clamped rather than rejected: with four sources, -3
                // selects index 0 and 9 selects index 3.
                var new_index = value < 0 ? 0 : value >= Sources.Count ? Sources.Count - 1 : value;
                CurrentSource = Sources[new_index].Migration;
            }
        }
        Source _currentSource;
        /// <summary>
        /// The users current source selection.
        /// </summary>
        public Source CurrentSource { get => _currentSource; set {_currentSource = value; RaisePropertyChanged(); } }
        public MigrationAssistantViewModel()
        {
            // FromVersion must be computed before the sources are built, since the PreviousVersion
            // entry depends on it being non-zero.
            FromVersion = CalculateFromVersion();
            FindBackUps();
            if (AvailableBackUps.Any()) {
                Sources.Add(
                    new MigrationSource(
                        Source.Backup, 
                        "Import settings from a backup".Localize())
                    );
            }

            if (FromVersion > 0) {
                // Inserted at index 1 after the optional Backup entry was appended, so the order
                // stays NewRhino, PreviousVersion, RhsFile, Backup.
                Sources.Insert(1,
                    new MigrationSource(
                        Source.PreviousVersion, 
                        "Migrate settings from a previous version".Localize())
                    );
            }
        }

        int CalculateFromVersion()
        {
            var ret = 0;
            // Scans each major version from EARLEST_VERSION up to but excluding the running one;
            // for example, running version 9 on Windows checks 7 and 8, and the last one found
            // becomes the default ChosenVersion.
            for (int i = EARLEST_VERSION; i < RhinoApp.Version.Major; i++){
                if (TransferSettingsUtilities.TryGetDirectoryForVersion(i, out _)) {
                    PreviousVersions.Add(i);
                    ret = i;
                }
            }
            // LastOrDefault gives 0 when nothing was found, which ResolveBackUp later rejects as
            // an invalid version.
            ChosenVersion = PreviousVersions.LastOrDefault();
            return ret;
        }

        void FindBackUps()
        {
            AvailableBackUps.AddRange(TransferSettingsUtilities.GetBackUpDirectories(false));
        }

        static string BACKUP_FAILURE => 
            "Could not create back up, no settings have been migrated. Your data is safe.".Localize();

        static string COPY_FAILURE => 
            "Could not copy data successfully.".Localize();

        static string ROLLBACK_FAILURE => 
            "A serious error occurred whilst migrating data. Your settings folder is corrupted and must be restored from backup.".Localize();

        static string VERSION_INVALID => 
            "Rhino version number is invalid".Localize();

        static string WORKSPACE_REPLACE_FAILURE => 
            "Could not replace Window Layout paths".Localize();

        /// <summary>
        /// Resolves the migration for the users current source selection.
        /// </summary>
        internal bool ResolveBackUp(RunMode runMode, out List<TransferSettingsUtilities.CopyError> errors)
        {
            errors = new();
            
            try
            {
                if (CurrentSource == Source.NewRhino) {
                    // User has chosen the lowest friction path:
                    // Do nothing this run through.
                    return true;
                }

                // Allow us to copy across UI state without interference
                FileSettingsService.PreventSettingsWriteOut = true;

                // Save current state, which may be useful later:
                // For example, scripts used to set defaults etc
                TransferSettingsUtilities.TrySaveUIThings(Doc, out _);

                //migrating via .rhsettings file, replace the cleaned directory with what ever is in the file
                if (CurrentSource == Source.RhsFile) {
                    if (!File.Exists(RhsFilePath))
                        return FailureWithErrorMessage(errors, runMode, "The specified file does not exist".Localize());

                    // Back up current data directory, just in case
                    if (!TransferSettingsUtilities.TryCreateBackUp(out var backup, out errors))
                        return FailureWithErrorMessage(errors, runMode, BACKUP_FAILURE);

                    // Migrate using settings file
                    if (!TransferSettingsUtilities.TryExtractRhsFileToDataDirectory(RhsFilePath, backup, out errors))
                    {
                        // The partly extracted cleaned directory is removed before the rollback so
                        // the restore starts from an empty location; the rollback's own errors
                        // replace the extraction errors in the message.
                        TransferSettingsUtilities.TryDeleteDirectory(TransferSettingsUtilities.CleanedDataDirectory, out _);
                        TransferSettingsUtilities.TryPerformRollback(backup, out errors);
                        return FailureWithErrorMessage(errors, runMode, COPY_FAILURE);
                    }

                    return true;
                }

                //migrating from List of backup directories
                if(CurrentSource == Source.Backup) {
                    if (!Directory.Exists(ChosenBackUp))
                        return FailureWithErrorMessage(errors, runMode, 
                            "Backup directory does not exist.".Localize());

                    var success = MigrateDataFromFolder(runMode, ChosenBackUp);
                    // The chosen backup folder is deleted only when the migration succeeded,
                    // so it stops appearing in AvailableBackUps next time.
                    if (success)
                        TransferSettingsUtilities.TryDeleteDirectory(ChosenBackUp, out _);
                    return success;
                }

                //plugin and settings migration, more moving pieces if successful
                if (CurrentSource == Source.PreviousVersion) {
                    // Versions below EARLEST_VERSION or above 100 are refused before any path
                    // lookup, so a stray value set by a script never reaches the directory search
                    // or the packages folder name.
                    if (ChosenVersion < EARLEST_VERSION || ChosenVersion > 100)
                        return FailureWithErrorMessage(errors, runMode, VERSION_INVALID);

                    if (!TransferSettingsUtilities.TryGetDirectoryForVersion(ChosenVersion, out var path))
                        return FailureWithErrorMessage(errors, runMode, VERSION_INVALID);

                    if (!MigrateDataFromFolder(runMode, path))
                        return false;
                    // if we were successful copying the data directory, we want to migrate our plugins:
                    // plugin packages should also get installed in local/programdata so the workspaces get picked up
                    MigratePlugins();
                    return true;
                }
            }
            catch (Exception e)
            {
                HostUtils.LogDebugEvent($"MigrationAssistant: migration failed: {e.Message}");
                return false;
            }
            finally
            {
                // Runs on every exit path, including early returns and swallowed exceptions, so
                // every important error reaches the debug log once.
                foreach (var error in errors)
                    if(error.Severity!= TransferSettingsUtilities.CopyErrorSeverity.Unimportant)
                        HostUtils.LogDebugEvent($"{error.Message}");
            }
            // Reached when CurrentSource matched none of the branches, which reports success.
            return true;
        }
        /// <summary>
        /// Iterate through any plugins found in the desired version packages dir and install them for the current version.
        /// </summary>
        bool MigratePlugins()
        {
            try
            {
                var packages_base = Path.Combine(Rhino.ApplicationSettings.FileSettings.GetRootFolder(true), "packages");
                // The old folder is named after the major version with a ".0" suffix, such as
                // "8.0", while the new one uses the running major and minor, such as "9.1".
                var old_packages_dir = Path.Combine(packages_base, $"{ChosenVersion}.0");
                var new_packages_dir = Path.Combine(packages_base, $"{RhinoApp.Version.Major}.{RhinoApp.Version.Minor}");
                if (!Directory.Exists(old_packages_dir))
                    return true;

                var client = PackageManager.CreateYakClient("rhino");
                client.PackageFolder = old_packages_dir;
                var new_client = PackageManager.CreateYakClient("rhino");
                new_client.PackageFolder = new_packages_dir;
                var packages = client.List();
                foreach (var package in packages)
                {
                    try
                    {
                        var versions = new_client.Version.GetAll(package.Name).GetAwaiter().GetResult();
                        // Takes the first non-prerelease listing that has a distribution
                        // compatible with the running version; packages without one are skipped
                        // quietly.
                        var v_to_download = versions.FirstOrDefault(v => !v.Prerelease && 
                            v.Distributions.Any(d => d.IsCompatible(PackageManager.StrictVersion)));
                        if (v_to_download is null)
                            continue;

                        // This requests the version installed in the old folder, not the listing
                        // just found; v_to_download serves only as a compatibility check and
                        // supplies the name.
                        var file_path = new_client.Version.Download(v_to_download.Name, package.Version,
                                            PackageManager.StrictVersion).GetAwaiter().GetResult();
                        new_client.Install(file_path);
                        try
                        {
                            File.Delete(file_path);
                        }
                        catch { }
                    }
                    catch(Exception e)
                    {
                        HostUtils.LogDebugEvent($"MigrationAssistant: failed to install package '{package.Name}' for v{RhinoApp.Version.Major}: {e.Message}");
                    } 
                }
            }
            catch(Exception e)
            {
                HostUtils.LogDebugEvent("Error intializing Yak Manager: " + e.Message);
                // Only failures outside the per-package loop, such as creating the clients or
                // listing packages, return false.
                return false;
            }
            return true;
        }
        /// <summary>
        /// Create a back up, delete then copy the  folder to the new cleaned directory, copy across license info and any package workspaces.
        /// </summary>
        bool MigrateDataFromFolder(RunMode mode, string source)
        {
            // Create a backup:
            if (!TransferSettingsUtilities.TryCreateBackUp(out var backup, out var errors))
                return FailureWithErrorMessage(errors, mode, BACKUP_FAILURE);

            // delete the newly created cleaned directory
            TransferSettingsUtilities.TryDeleteDirectory(TransferSettingsUtilities.CleanedDataDirectory, out _);

            //copy the old directory here:
            if (!TransferSettingsUtilities.TryCopyDirectory(source, TransferSettingsUtilities.CleanedDataDirectory, out errors))
            {
                TransferSettingsUtilities.TryDeleteDirectory(TransferSettingsUtilities.CleanedDataDirectory, out _);
                // The message tells the user whether the rollback restored the previous state or
                // whether the folder must be restored by hand.
                return TransferSettingsUtilities.TryPerformRollback(backup, out errors)
                    ? FailureWithErrorMessage(errors, mode, COPY_FAILURE)
                    : FailureWithErrorMessage(errors, mode, ROLLBACK_FAILURE);
            }

            // patch the new Rhino.yaml with updated license information:
            TransferSettingsUtilities.CopyAcrossPreviousLicenseInfo(backup);

            // need to update all .3dmwl (workspace files) otherwise copied packages wont have workspaces
            return TransferSettingsUtilities.TryReplaceWorkspaceRelativePaths(source, out errors)
                || FailureWithErrorMessage(errors, mode, WORKSPACE_REPLACE_FAILURE);
        }

        /// <summary>
        /// Print information for devs. Message box in interactive mode, command line otherwise.
        /// </summary>
        public static bool FailureWithErrorMessage(List<TransferSettingsUtilities.CopyError> errors, RunMode mode, string message)
        {
            // Always log to debug
            foreach (var error in errors)
                HostUtils.LogDebugEvent(string.Format("{0} | {1}\n", error.Severity, error.Message));

            // Scripted and non-interactive runs get a command-line message instead of a modal box,
            // so they never block waiting for input.
            if (mode != RunMode.Interactive)
                RhinoApp.WriteLine(message);
            else
                MessageBox.Show(message, MessageBoxButtons.OK, MessageBoxType.Information);

            // Always returns false so callers can write "return FailureWithErrorMessage(...)" on a
            // failure path.
            return false;
        }
    }


    sealed class HeadlessMigrationViewModel : ViewModel
    {
        [RhinoEnum(0, typeof(MigrationAssistantViewModel.Source))]
        public MigrationAssistantViewModel.Source Source { get; set; }
    }
    sealed class HeadlessRhsFileViewModel : ViewModel
    {
        [RhinoString(0, false, NameProperty="RhinoSettingsFilePath")]
        public string RhsFilePath { get; set; }
    }
    sealed class HeadlessBackupDirectoryViewModel : ViewModel
    {
        List<string> TrueBackUpDirectories { get; } = TransferSettingsUtilities.GetBackUpDirectories(false);
        List<string> PrivateBackUpDirectories { get; } = GetDirectories();

        public HeadlessBackupDirectoryViewModel() { }
        private static List<string> GetDirectories()
        {
            // Every directory yields one display name, keeping the list in line with
            // TrueBackUpDirectories, since CurrentlySelected maps SelectedIndex by position.
            List<string> dates = new();
            var directories = TransferSettingsUtilities.GetBackUpDirectories(false);
            foreach (var item in directories) 
            {
                // The Name property keeps only the last path segment, which is what the date
                // parser expects.
                var directory = new DirectoryInfo(item);
                if (!TransferSettingsUtilities.TryGetBackUpDirectoryDate(directory.Name, out var d))
                    dates.Add(directory.Name);
                else
                {
                    // Turns the date into a name suited to the command line; any run of non-word
                    // characters becomes one underscore.
                    var filename = d.ToLongDateString() + '_' + d.ToShortTimeString();
                    filename = Regex.Replace(filename, @"\W+", "_");
                    dates.Add(filename);
                }
            }
            return dates;
        }
        public int SelectedIndex { get; set; }
        [RhinoStringList(0, "SelectedIndex", NameProperty = "RhinoSettingsFilePath")]
        public List<string> BackUpDirectories => PrivateBackUpDirectories;
        /// <summary>
        /// Returns null when SelectedIndex is outside the list.
        /// </summary>
        public string CurrentlySelected => TrueBackUpDirectories.ElementAtOrDefault(SelectedIndex);
    }
}
