/*
 * Hosts a document-bound ThicknessAnalysisPanel in a modal "Thickness Analysis" dialog owned by
 * the main window. The command fails when there is no active view; otherwise it returns the Result
 * the dialog gives when it closes.
 */
using Commands.UI.ThicknessAnalysis;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.UI;
using Rhino.UI.Forms;

namespace Commands.Commands
{
    [CommandStyle(Style.ScriptRunner)]
    public class ThicknessTestCommand : Command
    {
        public ThicknessTestCommand()
        {
            TheCommand = this;
        }

        public static ThicknessTestCommand TheCommand { get; private set; }

        public override string EnglishName => "ThicknessTest";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var view = doc.Views.ActiveView;
            if (view is null) return Result.Failure;
            ThicknessAnalysisPanel panel = new ThicknessAnalysisPanel(doc);

            CommandDialog dlg = new CommandDialog();
            dlg.Title = "Thickness Analysis";
            dlg.Content = panel;

            return dlg.ShowModal(RhinoEtoApp.MainWindow);
        }
    }
}
