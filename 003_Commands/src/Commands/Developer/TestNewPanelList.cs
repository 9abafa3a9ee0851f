/*
 * Opens the tab-panel browser with a null argument and returns Success without checking what the
 * browser did.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.ScriptRunner)]
    public class TestNewPanelList : Command
    {
        public override string EnglishName
        {
            get { return "TestNewPanelList"; }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            Rhino.UI.TabPanels.TabPanelBrowser.Browse(null);
            return Result.Success;
        }
    }
}
