/*
 * Shows or hides the macro editor panel. An interactive run just opens the panel if it is hidden.
 * A scripted run loops on a command-line option list, Visible = Yes/No/Toggle, and acts on each
 * choice before prompting again. Pressing Enter ends the loop as success, and any other non-option
 * result ends it as a cancel.
 */
using System;
using System.Runtime.InteropServices;
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;

namespace Commands.Commands.MacroEditorCommand
{
  [Guid("A2B6FE36-461D-4260-A892-493EAC72CDFD")]
  [CommandStyle(Style.DoNotRepeat)]
  public class MacroEditorCommand : Command
  {
    public override string EnglishName => LOC.COMMANDNAME("MacroEditor");

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Interactive runs never prompt; they only make sure the panel is shown.
      if (mode == RunMode.Interactive)
      {
        if (!Panels.IsPanelVisible(MacroEditorPanel.PanelId, true))
          Panels.OpenPanel(MacroEditorPanel.PanelId);

        return Result.Success;
      }

      // Any mode other than interactive or scripted does nothing and reports success.
      if (mode != RunMode.Scripted)
        return Result.Success;

      // The list order matters: index 0 opens the panel, 1 closes it and 2 toggles it, matching
      // the branches below.
      LocalizeStringPair[] listValues = new[] {
        Localization.LocalizeCommandOptionValue("Yes", 636),
        Localization.LocalizeCommandOptionValue("No", 637),
        Localization.LocalizeCommandOptionValue("Toggle", 649)
      };

      GetResult result;
      while (true)
      {
        // This is recomputed on each pass, so the prompt shows the panel's current state: 0 (Yes)
        // when visible, 1 (No) when hidden.
        int listCurrentValue = !Panels.IsPanelVisible(MacroEditorPanel.PanelId, true) ? 1 : 0;

        // All this below can be awful easily replaced with simple GetToggle(),
        // but would then not match what metrunitstoolbar and other enum toggles are doing...
        GetOption go = new GetOption();
        go.SetCommandPrompt(Localization.LocalizeString("Choose MacroEditor option", 638));
        go.AddOptionList(Localization.LocalizeCommandOptionName("Visible", 635), listValues, listCurrentValue);
        // Enter without an option returns GetResult.Nothing, which breaks the loop and ends with
        // success.
        go.AcceptNothing(true);
        result = go.Get();

        if (result != GetResult.Option)
          break;

        CommandLineOption option = go.Option();
        if (option.Index == 0) // This looks like its just excess baggage to have the localizable command parameter and the option index in code...
          return Result.Failure;
        listCurrentValue = option.CurrentListOptionIndex;

        if (listCurrentValue == 0)
        {
#pragma warning disable CS0612 // Type or member is obsolete
          if (!Panels.IsPanelVisible(MacroEditorPanel.PanelId, true))
            Panels.OpenPanel(MacroEditorPanel.PanelId);
#pragma warning restore CS0612 // Type or member is obsolete
        }
        else if (listCurrentValue == 1)
        {
#pragma warning disable CS0612 // Type or member is obsolete
          if (Panels.IsPanelVisible(MacroEditorPanel.PanelId, true))
            Panels.ClosePanel(MacroEditorPanel.PanelId);
#pragma warning restore CS0612 // Type or member is obsolete
        }
        else
        {
#pragma warning disable CS0612 // Type or member is obsolete
          // Toggle reads visibility at this moment, so a panel opened by an earlier pass is
          // closed.
          if (Panels.IsPanelVisible(MacroEditorPanel.PanelId, true))
            Panels.ClosePanel(MacroEditorPanel.PanelId);
          else
            Panels.OpenPanel(MacroEditorPanel.PanelId);
#pragma warning restore CS0612 // Type or member is obsolete
        }
      }

      // Escape, or any result other than Nothing, is reported as a cancel.
      if (result != GetResult.Nothing)
        return Result.Cancel;
      return Result.Success;
    }

    public static void DoHelp()
    {
      // Opens the help topic tied to this command's Guid.
      DisplayHelp(typeof(MacroEditorCommand).GUID);
    }
  }
}
