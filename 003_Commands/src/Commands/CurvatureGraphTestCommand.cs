/*
 * Shows a curvature graph analysis panel in a modal dialog. The command needs an active view and
 * fails without one. Unlike the sibling analysis commands, the panel is built without the
 * document. The command's result is the Result the "Curvature Graph" dialog returns when it
 * closes, owned by the main Rhino window.
 */
using Commands.UI.CurvatureGraphAnalysis;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Display;
using Rhino.UI;
using Rhino.UI.Forms;

namespace Commands.Commands
{
    [CommandStyle(Style.ScriptRunner)]
    public class CurvatureGraphTestCommand : Command
    {
        public CurvatureGraphTestCommand()
        {
            TheCommand = this;
        }

        public static CurvatureGraphTestCommand TheCommand { get; private set; }

        public override string EnglishName => "CurvatureGraphTest";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var view = doc.Views.ActiveView;
            if (view is null) return Result.Failure;
            // The panel takes no document argument, so any document it uses must come from
            // elsewhere.
            CurvatureGraphAnalysisPanel panel = new CurvatureGraphAnalysisPanel();

            CommandDialog dlg = new CommandDialog();
            dlg.Title = "Curvature Graph";
            dlg.Content = panel;

            return dlg.ShowModal(RhinoEtoApp.MainWindow);
        }
    }
}
