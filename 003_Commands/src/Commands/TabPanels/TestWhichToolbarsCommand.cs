/*
 * Hidden command that shows a message box naming which toolbar system is active, chosen from
 * ToolbarSettings.UseNewToolbars, and then returns Success.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI.Internal.TabPanels;

namespace Commands.Commands.TabPanels
{
    [CommandStyle(Style.Hidden)]
    public class TestWhichToolbarsCommand : Command
    {
        public override string EnglishName => "TestWhichToolbars";

        protected override Result RunCommand(RhinoDoc doc, RunMode runMode)
        {
            // A true setting gives the label NEW, and false gives OLD.
            var whichSystem = ToolbarSettings.UseNewToolbars
                ? "NEW"
                : "OLD"
            ;

            Eto.Forms.MessageBox.Show($"You are using the {whichSystem} system.");

            return Result.Success;
        }
    }
}
