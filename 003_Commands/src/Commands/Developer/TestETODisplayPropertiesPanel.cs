/*
 * Registers a Rhino command named DisplayProperties that opens the panel identified by
 * DialogPanels.DisplayPropertiesPanel.PanelId and then reports success.
 */
using Rhino.Commands;
using Rhino.Geometry;
using Rhino.Input.Custom;
using Rhino;
using Rhino.UI;
using Eto.Drawing;
using Eto.Forms;

namespace Commands.Commands.Developer
{
    public class TestETODisplayPropertiesPanel : Rhino.Commands.Command
    {
        public override string EnglishName => "DisplayProperties";

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            Panels.OpenPanel(DialogPanels.DisplayPropertiesPanel.PanelId);

            return Result.Success;
        }
    }
}
