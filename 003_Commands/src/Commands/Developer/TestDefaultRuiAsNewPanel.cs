/*
 * Passes the given document and the in-memory default RUI file to
 * TabPanelCollection.CollectionsFromVisibleGroups. It then returns Success without looking at what
 * that call produced.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.ScriptRunner)]
    public class TestDefaultRuiAsNewPanel : Command
    {
        public override string EnglishName
        {
            get { return "TestDefaultRuiAsNewPanel"; }
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            Rhino.UI.TabPanels.TabPanelCollection.CollectionsFromVisibleGroups(doc, Rhino.UI.RuiIo.RuiDefaultRui.File);
            return Result.Success;
        }
    }
}
