/*
 * A hidden test command that opens the RUI explorer dialog modally for the document's UI instance.
 * It fails only when no instance is obtained, and returns Success whatever the dialog returns.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI;
using Rhino.UI.Internal.TabPanelDialogs.RuiExplorer;
using Rhino.UI.Internal.TabPanels;
using RHC = Rhino.Commands;

namespace Commands.Commands.TabPanels
{
    [RHC.CommandStyleAttribute(RHC.Style.Hidden)]
    public class TestRuiExplorerCommand : RHC.Command
    {
        public TestRuiExplorerCommand() { }

        public override string EnglishName => "TestRuiExplorer";

        protected override RHC.Result RunCommand(RhinoDoc doc, RunMode runMode)
        {
            if (!UIInstance.TryGetNewOrExistingInstance(doc.RuntimeSerialNumber, out UIInstance instance))
                return Result.Failure;

            var dialog = RuiExplorerDialog.OpenAt(instance);
            var mainWindow = RhinoEtoApp.MainWindowForDocument(doc);
            dialog.ShowModal(mainWindow);
            return Result.Success;
        }
    }
}
