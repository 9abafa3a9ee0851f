/*
 * Runs a curvature colour analysis through a modal dialog. The command fails at once when the
 * document has no active view. Otherwise it hosts a document-bound CurvatureColorAnalysisPanel in
 * a CommandDialog titled "Curvature", and returns whatever Result the dialog reports when it
 * closes.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Commands.UI.CurvatureColorAnalysis;
using Rhino.UI.Forms;
using Rhino.UI;

namespace Commands.Commands
{
    [CommandStyle(Style.ScriptRunner)]
    public class CurvatureAnalysisTestCommand : Command
    {
        /// <summary>
        /// Each construction overwrites the static TheCommand, so it holds the most recently
        /// constructed instance.
        /// </summary>
        public CurvatureAnalysisTestCommand()
        {
            TheCommand = this;
        }

        public static CurvatureAnalysisTestCommand TheCommand { get; private set; }

        public override string EnglishName => "CurvatureAnalysisTest";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var view = doc.Views.ActiveView;
            if (view is null) return Result.Failure;
            CurvatureColorAnalysisPanel panel = new CurvatureColorAnalysisPanel(doc);

            CommandDialog dlg = new CommandDialog();
            dlg.Title = "Curvature";
            dlg.Content = panel;

            // Blocks until the dialog closes; the dialog's Result becomes the command's result.
            return dlg.ShowModal(RhinoEtoApp.MainWindow);
        }
    }
}
