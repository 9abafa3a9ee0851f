/*
 * Shows the edge analysis panel in a modal dialog. A missing active view ends the command with
 * Failure. Otherwise an EdgeAnalysisPanel bound to the document becomes the content of a "Show
 * Edges" CommandDialog, and that dialog's closing Result is returned as the command result.
 */
using Commands.UI.EdgeAnalysis;
using Commands.UI.EmapAnalysis;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.UI;
using Rhino.UI.Forms;
using Commands.Commands;

namespace Commands.Commands
{
    [CommandStyle(Style.ScriptRunner)]
    public class ShowEdgesTestCommand : Command
    {
        public ShowEdgesTestCommand()
        {
            TheCommand = this;
        }

        public static ShowEdgesTestCommand TheCommand { get; private set; }

        public override string EnglishName => "ShowEdgesTest";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var view = doc.Views.ActiveView;
            if (view is null) return Result.Failure;
            EdgeAnalysisPanel panel = new EdgeAnalysisPanel(doc);

            CommandDialog dlg = new CommandDialog();
            dlg.Title = "Show Edges";
            dlg.Content = panel;

            return dlg.ShowModal(RhinoEtoApp.MainWindow);
        }
    }
}
