/*
 * Switches Rhino back to legacy tab panels. On macOS it also turns off the Eto ribbon bar and
 * warns that a restart is needed. On other platforms it warns that Rhino will close and then calls
 * RhinoApp.Exit.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Runtime;
using Rhino.UI.Internal.TabPanels;

namespace Commands.Commands.TabPanels
{
    [CommandStyle(Style.Hidden | Style.ScriptRunner)]
    public class TestDisableNewTabPanelsCommand : Command
    {
        public override string EnglishName => "TestDisableNewTabPanels";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            TabPanelSettings.DisableNewTabPanels();

            if (HostUtils.RunningOnOSX)
            {
                TabPanelSettings.UseEtoRibbonBar = false;
                Eto.Forms.MessageBox.Show("You must restart Rhino for changes to fully take affect", Eto.Forms.MessageBoxType.Warning);
            }
            else
            {
                Eto.Forms.MessageBox.Show("Rhino will close and must be restarted to enter legacy tab panel mode", Eto.Forms.MessageBoxType.Warning);
                RhinoApp.Exit();
            }
            return Result.Success;
        }
    }
}
