/*
 * Registers a second, per-document copy of the layers panel under the caption "TestLayers" the
 * first time the command runs. It then either opens that panel, or offers Hide, Show and Toggle
 * options that act on its current visibility. A static flag ensures RegisterPanel is called only
 * once for the life of the process.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Input.Custom;

namespace Commands.Commands.Developer
{
    [CommandStyle(Style.Hidden)]
    public class TestLayersPanel : Command
    {
        /// <summary>
        /// Static, so it holds across every run of the command. It is set only after RegisterPanel
        /// returns, so a registration that throws is attempted again on the next run.
        /// </summary>
        static bool g_panel_registered;

        public override string EnglishName => "TestLayersPanel";

        public TestLayersPanel()
        {
        }

        void RegisterTestLayersPanel()
        {
            Rhino.UI.Panels.RegisterPanel(this.PlugIn, typeof(Rhino.UI.DialogPanels.LayersPanel), "TestLayers", null, Rhino.Resources.ResourceIds.LayerSvg, Rhino.UI.PanelType.PerDoc);
            g_panel_registered = true;
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            if (!g_panel_registered)
                RegisterTestLayersPanel();

            // The id comes from the static PanelId of the same panel type that was passed to
            // RegisterPanel.
            var panelId = Rhino.UI.DialogPanels.LayersPanel.PanelId;

            // Interactive runs always open the panel without prompting; only scripted runs reach
            // the options below.
            if (mode == RunMode.Interactive)
            {
                Rhino.UI.Panels.OpenPanel(panelId);
                return Result.Success;
            }

            // Visibility is read once, before the prompt, so the chosen option acts on the state
            // that the prompt reports.
            bool isOpen = Rhino.UI.Panels.IsPanelVisible(panelId, true);

            string message = isOpen ? (this.EnglishName + " panel is visible. New value") : (this.EnglishName + " panel is hidden. New value");
           
            var gate = new GetOption();
            gate.SetCommandPrompt(message);
            var idxHide = gate.AddOption("Hide");
            var idxShow = gate.AddOption("Show");
            var idxToggle = gate.AddOption("Toggle");
            gate.Get();

            if (gate.CommandResult() != Result.Success)
                return gate.CommandResult();
            
            var optionPicked = gate.Option();
            if (null == optionPicked)
                return Result.Failure;

            var opt_index = optionPicked.Index;

            // Hide and Show act only when the panel is in the other state, so repeating either one
            // does nothing; Toggle flips whatever isOpen held.
            if(opt_index== idxHide)
            {
                if (isOpen)
                    Rhino.UI.Panels.ClosePanel(panelId);
            }
            else if (opt_index == idxShow)
            {
                if (false==isOpen)
                    Rhino.UI.Panels.OpenPanel(panelId);
            }
            else if (opt_index == idxToggle)
            {
                if (isOpen)
                    Rhino.UI.Panels.ClosePanel(panelId);
                else
                    Rhino.UI.Panels.OpenPanel(panelId);
            }

            return Result.Success;
        }

    }
}
