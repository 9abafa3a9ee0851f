/*
 * A hidden test command that flips the UseNewWindowLayouts toolbar setting and tells the user to
 * restart Rhino for the change to take effect.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI.Internal.TabPanels;
using RHC = Rhino.Commands;

namespace Commands.Commands.TabPanels
{
    [RHC.CommandStyleAttribute(RHC.Style.Hidden)]
    public class TestNewWindowLayoutCommand : RHC.Command
    {
        public TestNewWindowLayoutCommand() { }

        public override string EnglishName => "TestNewWindowLayout";

        protected override RHC.Result RunCommand(RhinoDoc doc, RunMode runMode)
        {
            // If the settings key is absent, the setting is first set to false, so the first run
            // turns it on.
            if (!RhinoAppSettings.ContainsKey("Rhino.Options.TabPanels.UseNewWindowLayouts"))
                ToolbarSettings.UseNewWindowLayouts = false;

            if (ToolbarSettings.UseNewWindowLayouts)
            {
                ToolbarSettings.UseNewWindowLayouts = false;
                RhinoApp.WriteLine("UseNewWindowLayouts is disabled");
            }
            else
            {
                ToolbarSettings.UseNewWindowLayouts = true;
                RhinoApp.WriteLine("UseNewWindowLayouts is enabled");
            }

            RhinoApp.WriteLine("Please restart Rhino");

            return Result.Success;
        }
    }
}
