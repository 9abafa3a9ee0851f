/*
 * Shows a zebra analysis panel for the current document in a modal dialog titled "Zebra". The
 * command returns Failure when there is no active view. Otherwise its result is the Result the
 * dialog reports once the user closes it.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Geometry;
using Rhino.UI.Forms;
using Rhino.UI;
using Commands.Commands;
using Commands.UI.ZebraAnalysis;

namespace Commands.Commands
{
    [CommandStyle(Style.ScriptRunner)]
    public class ZebraTestCommand : Command
    {
        public ZebraTestCommand()
        {
            TheCommand = this;
        }

        public static ZebraTestCommand TheCommand { get; private set; }

        public override string EnglishName => "ZebraTest";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            var view = doc.Views.ActiveView;
            if (view is null) return Result.Failure;
            ZebraAnalysisPanel panel = new ZebraAnalysisPanel(doc);

            CommandDialog dlg = new CommandDialog();
            dlg.Title = "Zebra";
            dlg.Content = panel;

            return dlg.ShowModal(RhinoEtoApp.MainWindow);
        }
    }
}
