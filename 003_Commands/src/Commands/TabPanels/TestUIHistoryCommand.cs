/*
 * A hidden test command that shows the UI history form for the document's UI instance at point
 * (100, 100). It returns Failure when no instance is obtained.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI.Internal.TabPanelForms;
using Rhino.UI.Internal.TabPanels;
using RHC = Rhino.Commands;

namespace Commands.Commands.TabPanels
{
    [RHC.CommandStyleAttribute(RHC.Style.Hidden)]
    public class TestUIHistoryCommand : RHC.Command
    {
        public TestUIHistoryCommand() { }

        public override string EnglishName => "TestUIHistory";

        protected override RHC.Result RunCommand(RhinoDoc doc, RunMode runMode)
        {
            if (!UIInstance.TryGetNewOrExistingInstance(doc.RuntimeSerialNumber, out UIInstance instance))
                return Result.Failure;

            UIHistoryForm.Show(instance, new Eto.Drawing.Point(100, 100));

            return Result.Success;
        }
    }
}
