/*
 * Turns on the new tab panels. On macOS it also enables the Eto ribbon bar and asks for a restart.
 * On other platforms it first runs the scripted -ToolbarReset command, then warns and calls
 * RhinoApp.Exit.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;
using Rhino.UI.Internal.TabPanels;

namespace Commands.Commands.TabPanels
{
    [CommandStyle(Style.Hidden | Style.ScriptRunner)]
    public class TestEnableNewTabPanelsCommand : Command
    {
        public override string EnglishName => "TestEnableNewTabPanels";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            TabPanelSettings.EnableNewTabPanels();

            if (HostUtils.RunningOnOSX)
            {
                TabPanelSettings.UseEtoRibbonBar = true;
                Eto.Forms.MessageBox.Show("You must restart Rhino for changes to fully take affect", Eto.Forms.MessageBoxType.Warning);
            }
            else
            {
                // The reset runs before Exit, so it takes effect in this session; true echoes the
                // script to the command line.
                RhinoApp.RunScript("_-ToolbarReset", true);
                Eto.Forms.MessageBox.Show("Rhino will new close", Eto.Forms.MessageBoxType.Warning);
                RhinoApp.Exit();
            }

            return Result.Success;
        }
    }
}
