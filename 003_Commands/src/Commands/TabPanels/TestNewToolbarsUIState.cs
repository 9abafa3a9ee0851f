/*
 * A hidden test command that opens a non-modal UI state form for the document's UI instance. It
 * returns Success even when no instance is obtained.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI.Internal.TabPanelForms;
using Rhino.UI.Internal.TabPanels;
using RHC = Rhino.Commands;

namespace Commands.Commands.TabPanels
{
    [RHC.CommandStyleAttribute(RHC.Style.Hidden)]
    public class TestNewToolbarsUIState : RHC.Command
    {
        public TestNewToolbarsUIState() { }

        public override string EnglishName => "TestNewToolbarsUIStateCommand";

        protected override RHC.Result RunCommand(RhinoDoc doc, RunMode runMode)
        {
            if (UIInstance.TryGetNewOrExistingInstance(doc.RuntimeSerialNumber, out var instance))
            {
                var form = new UIStateForm(instance);
                form.Show();
            }

            return Result.Success;
        }
    }
}
