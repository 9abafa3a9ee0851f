/*
 * Runs the end analysis UI modally under the command name "ShowEndsTest". The command fails when
 * no view is active; otherwise it places a document-bound EndAnalysisPanel in a CommandDialog and
 * returns the Result that dialog gives when closed.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
using Commands.UI.EndAnalysis;
using Rhino.UI.Forms;
using Rhino.UI;

namespace Commands.Commands
{
    [CommandStyle(Style.ScriptRunner)]
    public class ShowEndTestCommand : Command
    {
        public ShowEndTestCommand()
        {
            TheCommand = this;
        }

        public static ShowEndTestCommand TheCommand { get; private set; }

        /// <summary>
        /// The command name differs from the class name: "ShowEndsTest" has an extra "s".
        /// </summary>
        public override string EnglishName => "ShowEndsTest";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var view = doc.Views.ActiveView;
            if (view is null) return Result.Failure;
            EndAnalysisPanel panel = new EndAnalysisPanel(doc);

            CommandDialog dlg = new CommandDialog();
            dlg.Title = "End Analysis";
            dlg.Content = panel;

            return dlg.ShowModal(RhinoEtoApp.MainWindow);
        }
    }
}
