/*
 * Dialog that downloads and installs one package version through the view model's Yak client; it
 * is also the base class for the uninstall dialog, which overrides the texts and Default_Click.
 * The constructor captures the package name and version and builds a layout whose progress section
 * starts hidden. A click on the default button shows that section, downloads with progress
 * reporting and cancellation, installs, deletes the download, sets the restart flags, and asks the
 * view model to refresh. Cancel signals the shared token source and closes the dialog.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Rhino.UI;
using Yak;

namespace Commands.UI
{
    internal class InstallDialog : Eto.Forms.AutoSizingDialogCommands<bool>
    {
        /// <summary>
        /// The package manager view model
        /// </summary>
        protected global::Commands.ViewModels.PackageManagerViewModel _pmvm;
        private global::Commands.ViewModels.PackageInformation _pi;
        /// <summary>
        /// The name of the package being installed
        /// </summary>
        protected string _name;
        /// <summary>
        /// The version of the package being installed
        /// </summary>
        protected string _version;
        /// <summary>
        /// The install button 
        /// </summary>
        protected Eto.Forms.Button _default;
        private Eto.Forms.Button _cancel;
        protected Eto.Forms.Control _progress_stack;
        /// <summary>
        /// A label to display info about installation progression
        /// </summary>
        protected Eto.Forms.Label _status;
        /// <summary>
        /// The installation progress bar
        /// </summary>
        protected Eto.Forms.ProgressBar _progress;
        /// <summary>
        /// Created on each click in Default_Click and null before the first one, which is why
        /// Abort_Click uses a null-conditional Cancel.
        /// </summary>
        private CancellationTokenSource _cts;

        /// <summary>
        /// The value of the button
        /// </summary>
        public virtual string DefaultButtonText => Localization.LocalizeString("Install", 1485);
        
        /// <summary>
        /// The main text explaining what will be installed.
        /// </summary>
        public virtual string ActionMessage => Localization.LocalizeString("The following packages will be downloaded and installed:", 2179);
        
        /// <summary>
        /// Provides the name and version of the package to perform the operation on
        /// </summary>
        public virtual string PackageText => _name + " (" + _version + ")";

        public InstallDialog(global::Commands.ViewModels.PackageManagerViewModel pmvm, global::Commands.ViewModels.PackageInformation pi)
        {
            _pmvm = pmvm;
            this._pi = pi;
            _name = pi.Name;
            // Null when no version is selected; string concatenation treats null as empty, so
            // PackageText then reads "Name ()".
            _version = pi.SelectedVersion?.Number;
            Title = Localization.LocalizeString("Package Manager", 1482);
            // A height of -1 leaves the height to be sized from the content.
            ClientSize = new Eto.Drawing.Size(520, -1);

            // DefaultButtonText is virtual and is read in this base constructor, so a derived
            // override's text is used. _name and _version are already assigned before
            // ActionMessage and PackageText are read for the labels below.
            _default = new Eto.Forms.Button { Text = DefaultButtonText };
            _default.Click += Default_Click;

            _cancel = new Eto.Forms.Button { Text = Localization.LocalizeString("Cancel", 2161) };
            _cancel.Click += Abort_Click;

            _status = new Eto.Forms.Label {  TextAlignment = Eto.Forms.TextAlignment.Left };
            _progress = new Eto.Forms.ProgressBar { Enabled = false, MaxValue = 100 };

            // Stays hidden until Default_Click makes it visible.
            _progress_stack = new Eto.Forms.StackLayout
            {
                HorizontalContentAlignment = Eto.Forms.HorizontalAlignment.Stretch,
                Spacing = 5,
                Items =
                {
                    new Rhino.UI.Controls.Divider(),
                    _status,
                    _progress
                },
                Visible = false
            };

            Content = new Eto.Forms.StackLayout
            {
                HorizontalContentAlignment = Eto.Forms.HorizontalAlignment.Stretch,
                Orientation = Eto.Forms.Orientation.Vertical,
                Spacing = 5,
                Padding = 10,
                Items =
                {
                    new Eto.Forms.Label{Text = ActionMessage, TextAlignment=Eto.Forms.TextAlignment.Left},
                    new Eto.Forms.Label{Text = PackageText, TextAlignment=Eto.Forms.TextAlignment.Left},
                    _progress_stack,
                    new Eto.Forms.StackLayoutItem(null, true),
                    new Eto.Forms.StackLayout
                    {
                        Orientation = Eto.Forms.Orientation.Horizontal,
                        HorizontalContentAlignment = Eto.Forms.HorizontalAlignment.Right,
                        Spacing = 5,
                        Items =
                        {
                            null, // spacer
                            _default,
                            _cancel
                        }
                    }
                }
            };

            // Binding these as DefaultButton and AbortButton lets Enter trigger the install and
            // Escape route to Abort_Click.
            DefaultButton = _default;
            AbortButton = _cancel;
        }

        private void Abort_Click(object sender, EventArgs args)
        {
            // Cancels a running download only if one has started; the dialog closes in either
            // case.
            _cts?.Cancel();
            Close();
        }

        // Intended to be overriden by derived classes
        public virtual async void Default_Click(object sender, EventArgs args)
        {
            // The default button is disabled so a second click cannot start another download while
            // this one runs.
            _progress.Enabled = true;
            _progress_stack.Visible = true;
            _default.Enabled = false;
            var is_installed = _pi.IsInstalled;

            _cts = new CancellationTokenSource();
            var token = _cts.Token;

            // Reported values are fractions scaled to the bar's 0 to 100 range, so 0.42 becomes
            // 42. Progress<float> raises reports through the synchronization context captured when
            // it is created here.
            var progress = new Progress<float>(value => _progress.Value = (int)(value * 100));

            var yak = _pmvm.TheOneYakClient;

            try
            {
                // The status text is updated before each stage: download, install, then success.
                _status.Text = string.Format(Localization.LocalizeString("Downloading {0} ({1})...", 2162), _name, _version);
                var filename = await yak.Version.Download(_name, _version,
                    progress: progress,
                    cancellation_token: token);

                _status.Text = string.Format(Localization.LocalizeString("Installing {0} ({1})...", 2163), _name, _version);
                yak.Install(filename);
                _status.Text = string.Format(Localization.LocalizeString("Successfully installed {0} ({1})", 2164), _name, _version);
                // The downloaded file is deleted only after Install has returned.
                System.IO.File.Delete(filename);
            }
            catch (TaskCanceledException)
            {
                Close();
                return;
            }
            catch (Exception e)
            {
                // Yak API and Yak errors are shown as warnings. Any other error is shown as an
                // error and reported, and each failure closes the dialog before the restart flags
                // are set. A cancelled download closes the dialog without a message.
                if (e is ApiException || e is YakException)
                {
                    Eto.Forms.MessageBox.Show(this, e.Message, Eto.Forms.MessageBoxType.Warning);
                }
                else
                {
                    Eto.Forms.MessageBox.Show(this, e.Message, Eto.Forms.MessageBoxType.Error);
                    Rhino.Runtime.HostUtils.ExceptionReport("PackageManager.Install", e);
                }
                Close();
                return;
            }

            // Fills the bar, since the last progress report may have been below the maximum.
            _progress.Value = _progress.MaxValue;

            // A restart is flagged both plug-in-wide and on the view model.
            CommandsPlugIn.PackageManagerApplicationRestartRequired = true;
            _pmvm.GlobalRestartRequired = true;

            // Perfom a general refresh of the package UI
            Eto.Forms.Application.Instance.Invoke(() => _pmvm.UpdateNewlyInstalledPackage(_name, _version));

            // A short pause keeps the success text and the full bar on screen before the dialog
            // closes.
            await Task.Delay(500);

            Close();
        }
    }
}
