/*
 * Registers a per-document linetypes panel and provides a command that either opens it or, in
 * scripted runs, sets its visibility. The constructor stores the instance in a static property and
 * registers the panel. RunCommand branches on the run mode. Scripted runs go through
 * PanelVisibilitySetter, which reads the current visibility, offers Yes/No/Toggle and opens or
 * closes the panel to match.
 */
using System.Collections.Generic;
using Rhino;
using Rhino.UI;
using Rhino.UI.DialogPanels;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.Resources;
using Rhino.PlugIns;

namespace Commands.Commands
{
    public class LinetypesCommand : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("Linetypes");

        public static LinetypesCommand Instance { get; private set; }

        public LinetypesCommand()
        {
            // Instance always points at the most recently constructed command object.
            Instance = this;
            Panels.RegisterPanel(PlugIn, typeof(LinetypesCommandPanel), Localization.LocalizeString("Linetypes", 2493), null, ResourceIds.Svg_PanelLinetypesSvg, PanelType.PerDoc);
        }

        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            switch (mode)
            {
                // Scripted runs prompt for an option instead of opening the panel outright;
                // Success is returned even if no option is picked.
                case RunMode.Scripted:
                    PanelVisibilitySetter();
                    break;

                default:
                    Panels.OpenPanel(LinetypesCommandPanel.PanelId);
                    break;
            }
            return Result.Success;
        }

        private void PanelVisibilitySetter()
        {
            Panels.RegisterPanel(PlugIn, typeof(LinetypesCommandPanel), Localization.LocalizeString("Linetypes", 2494), null, ResourceIds.Svg_PanelLinetypesSvg, PanelType.PerDoc);
            bool isVisible = Panels.IsPanelVisible(LinetypesCommandPanel.PanelId, true);
            var ListOptions = new List<LocalizeStringPair>(3)
            {
            Localization.LocalizeCommandOptionValue("Yes", 1213),
            Localization.LocalizeCommandOptionValue("No", 1214),
            Localization.LocalizeCommandOptionValue("Toggle", 1215)
            };
            // The preselected list index mirrors the current state: a visible panel preselects Yes
            // (0), a hidden one No (1); Toggle (2) is never the default.
            int CurrentTrueFalse = isVisible ? 0 : 1;
            var gp = new GetOption();
            gp.SetCommandPrompt(Localization.LocalizeString("Select options", 2495));
            gp.AddOptionList(Localization.LocalizeCommandOptionName("TabVisible", 1212), ListOptions, CurrentTrueFalse);
            // Any result other than a chosen option, such as a cancel, leaves the panel unchanged.
            if (gp.Get() == GetResult.Option)
            {
                var option = gp.Option();
                if (option == null) return;
                CurrentTrueFalse = option.CurrentListOptionIndex;
                if (CurrentTrueFalse is 0)
                {
                    if (!isVisible) Panels.OpenPanel(LinetypesCommandPanel.PanelId);
                }
                else if (1 == CurrentTrueFalse)
                {
                    if (isVisible) Panels.ClosePanel(LinetypesCommandPanel.PanelId);
                }
                else
                {
                    // Toggle flips the state: a visible panel is closed, a hidden one is opened.
                    if (isVisible) Panels.ClosePanel(LinetypesCommandPanel.PanelId);
                    else Panels.OpenPanel(LinetypesCommandPanel.PanelId);
                }
            }
        }
    }
}
