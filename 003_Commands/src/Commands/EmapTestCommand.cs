/*
 * Hosts an EmapAnalysisPanel for the current document in a modal dialog titled "EMap Options".
 * Without an active view the command returns Failure before building any UI. Otherwise the
 * command's result is the Result the dialog returns on closing.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Commands.UI.EmapAnalysis;
using Rhino.UI.Forms;
using Rhino.UI;

namespace Commands.Commands
{
    [CommandStyle(Style.ScriptRunner)]
    public class EmapTestCommand : Command
    {
        public EmapTestCommand()
        {
            TheCommand = this;
        }

        public static EmapTestCommand TheCommand { get; private set; }

        public override string EnglishName => "EmapTest";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var view = doc.Views.ActiveView;
            if (view is null) return Result.Failure;
            EmapAnalysisPanel panel = new EmapAnalysisPanel(doc);

            CommandDialog dlg = new CommandDialog();
            dlg.Title = "EMap Options";
            dlg.Content = panel;

            return dlg.ShowModal(RhinoEtoApp.MainWindow);
        }
    }
}
