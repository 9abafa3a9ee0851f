/*
 * Hidden command that flips a static setting for whether tab panel navigation shows a menu on
 * right click, and reports the new state on the command line.
 */
using Rhino;
using Rhino.Commands;
using Rhino.UI.Internal.TabPanels.Controls;

namespace Commands.Commands.TestCommands;

[CommandStyle(Style.Hidden)]
public class TestTabRightClickCommand : Command
{
    public override string EnglishName => "TestTabRightClick";

    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, RunMode runMode)
    {
        TabPanelCollectionNavigationOptionsForm.ShowMenuOnRightClick
            = !TabPanelCollectionNavigationOptionsForm.ShowMenuOnRightClick;

        // Checked after the flip, so the message matches the state now in effect.
        if (TabPanelCollectionNavigationOptionsForm.ShowMenuOnRightClick)
        {
            RhinoApp.WriteLine("Right click menu is enabled");
        }
        else
        {
            RhinoApp.WriteLine("Right click menu is disabled");
        }

        return Rhino.Commands.Result.Success;
    }
}
