/*
 * Reuses the install dialog's layout to remove a package. It overrides the button text and action
 * message, shows only the package name, and replaces the click handler with a synchronous Remove
 * call under an indeterminate progress bar. On success it asks the view model to drop the package
 * before closing.
 */
using System;
using System.Threading.Tasks;
using Rhino.UI;
using Yak;

namespace Commands.UI
{
    internal class UninstallDialog : InstallDialog
    {
        public UninstallDialog(global::Commands.ViewModels.PackageManagerViewModel pmvm, global::Commands.ViewModels.PackageInformation pi): base(pmvm, pi) { }

        public override string DefaultButtonText =>  Localization.LocalizeString("Uninstall", 2165);

        public override string ActionMessage => Localization.LocalizeString("The following packages will be uninstalled:", 2166);
        
        /// <summary>
        /// Only the name is shown, since removal does not use a version; a null name displays as
        /// empty.
        /// </summary>
        public override string PackageText => _name ?? "";

        public override async void Default_Click(object sender, EventArgs args)
        {
            _progress.Indeterminate = true;
            _progress.Enabled = true;
            _progress_stack.Visible = true;
            _default.Enabled = false;
            var yak = _pmvm.TheOneYakClient;
            _status.Text = string.Format(Localization.LocalizeString("Removing {0}", 2167), _name);
            // An UninstallException still leads to the success message, but first sets both
            // restart flags. Any other exception is shown, reported, and closes the dialog.
            try
            {
                yak.Remove(_name);
            }
            catch (UninstallException)
            {
                CommandsPlugIn.PackageManagerApplicationRestartRequired = true;
                _pmvm.GlobalRestartRequired = true;
            }
            catch (Exception e)
            {
                Eto.Forms.MessageBox.Show(this, e.Message, Eto.Forms.MessageBoxType.Error);
                Rhino.Runtime.HostUtils.ExceptionReport(e);
                Close();
                return;
            }

            _status.Text = string.Format(Localization.LocalizeString("Successfully uninstalled {0}", 2168), _name);
            // Switching back to determinate mode lets the full bar show completion.
            _progress.Indeterminate = false;
            _progress.Value = _progress.MaxValue;
            // Runs only on the success path or after an UninstallException, never after another
            // error.
            _pmvm.UpdateUninstalledPackage(_name);
            await Task.Delay(500);

            Close();
        }
    }
}
