/*
 * Interactive command that lets the user choose where the command prompt appears and how its
 * options are drawn. It runs only when the Eto command UI is on. Two helper methods build ordered
 * lists that pair each enum value with its localized label. The command loop turns these lists
 * into two option lists, maps the picked index back to the enum through the same list, and writes
 * the choice straight to the shared CommandPanels settings. The loop repeats until the user
 * presses Enter; Escape cancels, but any change already applied stays.
 */
using System.Collections.Generic;
using System.Linq;
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

#pragma warning disable 612

namespace Commands.Commands
{
    public class CommandModeCommand : Command
    {
        public override string EnglishName => LOC.COMMANDNAME("CommandMode");

        /// <summary>
        /// The order of this list is the order of the Location options: the index the user picks is
        /// used directly as an index into this list, so its entries must match the labels passed to
        /// AddOptionList.
        /// </summary>
        private List<(CommandPromptLocation location, LocalizeStringPair nameStrings)> GetCommandModes()
        {
            List<(CommandPromptLocation location, LocalizeStringPair nameStrings)> CommandModes = new List<(CommandPromptLocation, LocalizeStringPair)>(3)
            {
                (CommandPromptLocation.SeparatePanel, Localization.LocalizeCommandOptionValue("SeparatePanel", 3362)),
                (CommandPromptLocation.Sidebar, Localization.LocalizeCommandOptionValue("Sidebar", 3363)),
                (CommandPromptLocation.CommandHistory, Localization.LocalizeCommandOptionValue("CommandHistory", 3844))
            };
            return CommandModes;
        }

        /// <summary>
        /// Works the same way as GetCommandModes: a picked Style index is looked up in this list,
        /// so its order is the order in which the options appear.
        /// </summary>
        private List<(CommandPromptStyle style, LocalizeStringPair nameStrings)> GetCommandStyles()
        {
            List<(CommandPromptStyle style, LocalizeStringPair nameStrings)> CommandStyles = new List<(CommandPromptStyle, LocalizeStringPair)>(3)
            {
                (CommandPromptStyle.Links, Localization.LocalizeCommandOptionValue("Links", 3845)),
                (CommandPromptStyle.Buttons, Localization.LocalizeCommandOptionValue("Buttons", 3846)),
                (CommandPromptStyle.Graphical, Localization.LocalizeCommandOptionValue("Graphical", 3847))
            };
            return CommandStyles;
        }


        protected override Result RunCommand(RhinoDoc doc, RunMode mode)
        {
            // Without the Eto command UI the command prints a hint and fails before building any
            // prompt.
            if (!CommandPanels.UseEtoCommandUI)
            {
                RhinoApp.WriteLine("The CommandMode command is only available when using the Eto command UI. Use the EtoCommandUI command to enable it.");
                return Result.Failure;
            }
            
            var commandMode = GetCommandModes();
            var commandStyle = GetCommandStyles();

            var dialog = new GetOption();
            dialog.SetCommandPrompt(Localization.LocalizeString("Select Command Mode", 3027));
            // Accepting nothing makes Enter return GetResult.Nothing, which is the only way the
            // loop below ends with success.
            dialog.AcceptNothing(true);

            GetResult res = GetResult.Cancel;
            CommandPromptLocation commandLocation = CommandPanels.PromptLocation;
            CommandPromptStyle currentCommandStyle = CommandPanels.PromptStyle;

            // Options are cleared and added again on each pass so the lists show the values just
            // chosen; FindIndex yields -1 if the current setting is not in the list.
            while (res != GetResult.Nothing)
            {
                dialog.ClearCommandOptions();
                var idxModeList = dialog.AddOptionList(
                    Localization.LocalizeCommandOptionName("Location", 3360),
                    commandMode.Select(m => m.nameStrings),
                    commandMode.FindIndex(m => m.location == commandLocation));
                var idxStyleList = dialog.AddOptionList(
                    Localization.LocalizeCommandOptionName("Style", 3361),
                    commandStyle.Select(s => s.nameStrings),
                    commandStyle.FindIndex(s => s.style == currentCommandStyle));
                
                res = dialog.Get();

                switch (res)
                {
                    case GetResult.Cancel:
                        return Result.Cancel;
                    case GetResult.Option:
                        if (dialog.OptionIndex() == idxModeList)
                        {
                            var option = dialog.Option();
                            if (option == null)
                                return Result.Failure;
                            // Example: picking the second Location entry gives index 1, which maps
                            // to CommandPromptLocation.Sidebar in the list from GetCommandModes.
                            CommandPromptLocation selectedMode = commandMode[option.CurrentListOptionIndex].location;
                            if(selectedMode != commandLocation)
                            {
                                commandLocation = selectedMode;
                                // The setting is applied at once rather than on exit, so a later
                                // Escape does not undo it.
                                CommandPanels.PromptLocation = commandLocation;
                                RhinoApp.WriteLine(Localization.LocalizeString("Now using {0} prompt location.", 2527), CommandPanels.PromptLocation);
                            }
                        }
                        else if (dialog.OptionIndex() == idxStyleList)
                        {
                            var option = dialog.Option();
                            if (option == null)
                                return Result.Failure;
                            CommandPromptStyle selectedStyle = commandStyle[option.CurrentListOptionIndex].style;
                            if (selectedStyle != currentCommandStyle)
                            {
                                currentCommandStyle = selectedStyle;
                                CommandPanels.PromptStyle = currentCommandStyle;
                                RhinoApp.WriteLine(Localization.LocalizeString("Now using {0} prompt style.", 3359), CommandPanels.PromptStyle);
                            }
                        }
                        // After an option is handled the loop shows the prompt again; any other
                        // result that is neither Cancel nor Nothing also just loops.
                        break;
                }
            }
            return Result.Success;
        }
    }
}
