/*
 * Lets the user pick a leader and edits it in a modal dialog. RunCommand delegates to
 * RunCommandV9, which rejects any pick that is not a LeaderObject carrying leader geometry. It
 * then wraps the leader in a view model bound to a panel and shows that panel in a CommandDialog
 * over the main window. The edited text is committed when the dialog closes, and the views are
 * redrawn afterwards.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.Controls;
using Rhino.UI.Forms;
using Rhino.UI.ViewModels;
using System;
using static Rhino.UI.Localization;

namespace Commands.Commands
{
    public class RLeaderEditCommand : Command
    {
        public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("RLeaderEdit");

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            return RunCommandV9(doc, mode);
        }

        private Result RunCommandV9(RhinoDoc doc, RunMode mode)
        {
            var go = new LeaderGetObject();
            go.SetCommandPrompt(LocalizeString("Leader to edit", 168));
            // The filter admits every annotation kind; the cast to LeaderObject below is what
            // turns away non-leaders, with Failure.
            go.GeometryFilter = ObjectType.Annotation;
            var res = go.Get();

            // Only Cancel and Object are handled; any other get result ends with Failure.
            switch (res)
            {
                case Rhino.Input.GetResult.Cancel:
                    return Result.Cancel;
                case Rhino.Input.GetResult.Object:
                    // Only the first picked object is edited.
                    var obj_ref = go.Object(0);
                    if (obj_ref is null) return Result.Failure;

                    var leaderObj = obj_ref.Object() as LeaderObject;
                    if (leaderObj is null) return Result.Failure;

                    var leader = leaderObj.LeaderGeometry;
                    if (leader is null) return Result.Failure;


                    // The view model takes an array of leader objects, so the single pick is
                    // passed as a one-element array.
                    var objs = new LeaderObject[] { leaderObj };
                    var vm = new LeaderV9ViewModel(0, doc, objs, Cep.CreateOrEdit);
                    var panel = new LeaderV9Panel( true, false);

                    // The data context is set before SizeDialogToContent sizes the dialog from the
                    // panel.
                    panel.SetDataContext(vm);

                    var dlg = new CommandDialog();
                    dlg.Title = LocalizeString("Edit Leader", 169);
                    dlg.Content = panel;

                    dlg.FocusDefaultButtonOnLoad = false;
                    panel.SizeDialogToContent(dlg);
                    dlg.AbortButton.Text = LocalizeString("Close", 82);
                    dlg.HelpButtonClick += (sender, args) => RhinoHelp.Show("commands/leader.htm");
                    // Closed fires however the dialog is dismissed, including through the
                    // relabelled Close button, so CommitTextString runs on every exit.
                    dlg.Closed += (sender, args) => vm.CommitTextString();

                    // The dialog result becomes the command result; views are redrawn regardless,
                    // so edits show at once.
                    var rc = dlg.ShowModal(RhinoEtoApp.MainWindow);
                    doc.Views.Redraw();
                    return rc;
                default:
                    return Result.Failure;
            }
        }

        /// <summary>
        /// Same pick-and-edit sequence as RunCommandV9 but with RLeaderViewModel and RLeaderPanel,
        /// a minimum size of 327 by 594 and a resizable dialog instead of sizing the dialog to the
        /// panel.
        /// </summary>
        private Result RunCommandLegacy(RhinoDoc doc, RunMode mode)
        {
            var go = new LeaderGetObject();
            go.SetCommandPrompt(LocalizeString("Leader to edit", 168));
            go.GeometryFilter = ObjectType.Annotation;
            var res = go.Get();

            switch (res)
            {
                case Rhino.Input.GetResult.Cancel:
                    return Result.Cancel;
                case Rhino.Input.GetResult.Object:
                    var obj_ref = go.Object(0);
                    if (obj_ref is null) return Result.Failure;

                    var leaderObj = obj_ref.Object() as LeaderObject;
                    if (leaderObj is null) return Result.Failure;

                    var leader = leaderObj.LeaderGeometry;
                    if (leader is null) return Result.Failure;


                    var objs = new LeaderObject[] { leaderObj };
                    var vm = new RLeaderViewModel(0, doc, objs, Cep.CreateOrEdit);
                    var panel = new RLeaderPanel( true, false);

                    panel.SetDataContext(vm);

                    var dlg = new CommandDialog();
                    dlg.Title = LocalizeString("Edit Leader", 169);

                    if (Rhino.Runtime.HostUtils.RunningOnOSX)
                        dlg.MinimumSize = new Eto.Drawing.Size(327, 594);
                    else
                        dlg.MinimumSize = new Eto.Drawing.Size(327, 594);
                    dlg.Content = panel;
                    dlg.Resizable = true;

                    dlg.FocusDefaultButtonOnLoad = false;
                    dlg.AbortButton.Text = LocalizeString("Close", 82);
                    dlg.HelpButtonClick += (sender, args) => RhinoHelp.Show("commands/leader.htm");
                    dlg.Closed += (sender, args) => vm.CommitTextString();

                    var rc = dlg.ShowModal(RhinoEtoApp.MainWindow);
                    doc.Views.Redraw();
                    return rc;
                default:
                    return Result.Failure;
            }
        }
    }
}
