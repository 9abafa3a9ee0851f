/*
 * A hidden test command that edits the SvgSwitcher.Debug feature flags on the command line and can
 * open the SVG editor. Each enum value becomes an option, and each pick sets or clears the
 * matching bits and applies them right away. Picking the value whose integer is -1 opens the
 * editor with fixed view options and ends the command. Cancel ends the loop.
 */
using Rhino;
using Rhino.UI;
using Rhino.UI.Internal.TabPanels.SvgEditor;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using System;
using System.Collections.Generic;
using System.Linq;
using RHC = Rhino.Commands;


namespace Commands.Commands.TabPanels
{
    [RHC.CommandStyleAttribute(Style.Hidden)]
    public class TestSvgEditorCommand : RHC.Command
    {
        public TestSvgEditorCommand() { }

        public override string EnglishName => "TestSvgEdit";

        protected override RHC.Result RunCommand(RhinoDoc doc, RunMode runMode)
        {
            // Maps each option index returned by GetOption to the feature value it controls.
            var optionDict = new Dictionary<int, SvgEditorFeatures>();

            SvgEditorFeatures currentEditorFeatures = SvgSwitcher.Debug;

            using (var get = new GetOption())
            {
                // Add all enumerators to the command, to have all their possible values exposed

                foreach (SvgEditorFeatures setting in System.Enum.GetValues(typeof(SvgEditorFeatures)).Cast<SvgEditorFeatures>())
                {
                    // The value whose integer is -1 becomes a plain option, not a toggle. Picking
                    // it opens the editor.
                    if ((int)setting == -1)
                    {
                        optionDict.Add(get.AddOption(setting.ToString()), setting);
                    }
                    else if (setting == SvgEditorFeatures.None || setting == SvgEditorFeatures.Stable)
                    {
                        const SvgEditorFeatures isStableOption = SvgEditorFeatures.Stable;
                        // None and Stable both reach this branch, and the check adds the single
                        // EditorStyle toggle only once. That toggle is keyed to Stable.
                        if (optionDict.Values.Contains(isStableOption))
                            continue;
                        // Add stable as a toggle
                        var toggle = new OptionToggle(currentEditorFeatures.HasFlag(SvgEditorFeatures.Stable), "Experimental", "Stable");
                        var index = get.AddOptionToggle("EditorStyle", ref toggle);
                        optionDict.Add(index, isStableOption);
                    }
                    // extra options are only added for internal developers
                    else if (RhinoApp.IsLoggedInAsTelteRaUser)
                    {
                        var toggle = new OptionToggle(currentEditorFeatures.HasFlag(setting), "Disabled", "Enabled");
                        var index = get.AddOptionToggle(setting.ToString(), ref toggle);
                        optionDict.Add(index, setting);
                    }
                }

                get.SetCommandPrompt("ToggleSvgEditor");
                get.SetCommandPromptDefault(SvgEditorFeatures.None.ToString());
                get.AcceptNothing(false);

                // Reread just before the loop, so edits start from the switcher's current flags.
                currentEditorFeatures = SvgSwitcher.Debug;

                while (get.Get() != GetResult.Cancel)
                {
                    // Picks that do not report Success are skipped and the prompt repeats.
                    if (get.CommandResult() != RHC.Result.Success)
                        continue;

                    var option = get.OptionIndex();

                    if (!optionDict.TryGetValue(option, out SvgEditorFeatures feature))
                        continue;

                    var currentFeature = get.Option().CurrentToggleValue;

                    // True ORs the flag in and false masks it out. For example, Stable|X with X
                    // toggled off becomes Stable. When the option has no toggle value, neither
                    // branch runs and the flags stay unchanged.
                    if (currentFeature is not null && currentFeature is true)
                    {
                        currentEditorFeatures |= feature;
                    }
                    else if (currentFeature is not null && currentFeature is false)
                    {
                        currentEditorFeatures &= ~feature;
                    }

                    // Applied after every handled pick, so changes take effect before the command
                    // ends.
                    SvgSwitcher.SetSvgEditor(currentEditorFeatures);


                    if ((int)feature == -1)
                    {
                        var options = new SvgViewOptions(
                            editorFeatures: currentEditorFeatures,
                            showCanvasAxes: false,
                            showGrids: false,
                            showSnaps: true,
                            showHistory: false,
                            showDimensions: true,
                            showMediumDetails: true,
                            mode: SvgModes.Edit,
                            previewSize: SvgPreviewSizes.Medium | SvgPreviewSizes.AutoHeight | SvgPreviewSizes.AutoWidth,
                            snapping: SvgSnappingStatus.Minor | SvgSnappingStatus.Official | SvgSnappingStatus.External
                        );

                        // The editor opens with the flags as set so far, and the command returns
                        // at once.
                        SvgSwitcher.OpenSvgEditor(RhinoEtoApp.MainWindowForDocument(doc), null, out _, options: options);

                        return RHC.Result.Success;
                    }
                }
            }


            return RHC.Result.Success;
        }
    }
}
