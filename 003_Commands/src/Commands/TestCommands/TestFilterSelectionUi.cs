/*
 * Registers the selection filter panel with the plug-in on every run, and in interactive mode
 * toggles it between open and closed; scripted runs only register it. The constructor publishes
 * the created command through the static Instance property.
 */
using Rhino;
using Rhino.Commands;

namespace Commands.Commands.TestCommands
{
    [CommandStyle(Style.Hidden)]
    public class TestFilterSelectionUi : Command
    {
        public TestFilterSelectionUi()
        {
            Instance = this;
        }
        public static TestFilterSelectionUi Instance { get; private set; }
        public override string EnglishName => "TestSelectionFilterUi";

        protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Registration is repeated on each run, with no check for an earlier one.
            Rhino.UI.Panels.RegisterPanel(CommandsPlugIn.Instance, typeof(Rhino.UI.DialogPanels.SelectionFilterUi), Rhino.UI.Localization.LocalizeString("Selection Filter",1120), null, Rhino.Resources.ResourceIds.Tabs_TabNamedSelectionsSvg, Rhino.UI.PanelType.System);

            if (mode == RunMode.Interactive)
            {
                //Toggle
                var panelId = Rhino.UI.DialogPanels.SelectionFilterUi.PanelId;

                // IsPanelVisible is checked first, so the panel opens when hidden and closes when
                // shown.
                if(false==Rhino.UI.Panels.IsPanelVisible(panelId, true))
                {
                    Rhino.UI.Panels.OpenPanel(panelId);
                }
                else
                {
                    Rhino.UI.Panels.ClosePanel(panelId);
                }
            }
            return Result.Success;
        }
    }
}
