/*
 * Hidden command that edits persisted display settings for the object snap and selection filter
 * button panels from a repeating option prompt. Each pass re-reads every setting and builds a
 * fresh prompt from those values. It then applies the one option the user picked, writes it to the
 * application settings and asks the open panels to refresh before looping. Enter ends the command
 * with success, and any other non-option result returns the prompt's command result. The color
 * options open a color dialog and store the light-theme and dark-theme highlight colors
 * separately.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Input;
using Rhino.Input.Custom;
using Rhino.UI;
using Rhino.UI.DialogPanels;
using System;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestOsnapToggles : Command
  {
    public override string EnglishName => "TestOSnapToggles";

    /// <summary>
    /// Holds the enum values in the same order as the Enum.GetNames list shown in the prompt, so a
    /// list position picks the matching value.
    /// </summary>
    static readonly ButtonDisplay[] DisplayValues = (ButtonDisplay[])Enum.GetValues(typeof(ButtonDisplay));

    /// <summary>
    /// Adding or reordering members changes which list position maps to which stored value.
    /// </summary>
    enum ButtonDisplay
    {
      Text,
      IconAndText,
      IconOnly,
      Dynamic,
      Checkbox
    }

    /// <summary>
    /// Turns a stored display value into its list position; a value not found in the array falls
    /// back to Dynamic's position, which is 3.
    /// </summary>
    static int DisplayIndex(PersistentSettings settings, string key)
    {
      int idx = Array.IndexOf(DisplayValues, settings.GetEnumValue(key, ButtonDisplay.Dynamic));
      return idx >= 0 ? idx : Array.IndexOf(DisplayValues, ButtonDisplay.Dynamic);
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var names = Enum.GetNames(typeof(ButtonDisplay));
      var ps = PersistentSettings.RhinoAppSettings;

      while (true)
      {
        int osDisplayIdx = DisplayIndex(ps, "OSnapButtonDisplay");
        // Stored sizes are clamped to 16..32 before use as initial values, so a stored 40 shows as
        // 32 and a stored 10 as 16, matching the OptionInteger limits.
        int osIconSizeInit = Math.Max(16, Math.Min(32, ps.GetInteger("OSnapIconSize", 18)));
        bool osStretchInit = ps.GetBool("OSnapStretchButtons", true);
        int selDisplayIdx = DisplayIndex(ps, "SelectionFilterButtonDisplay");
        int selIconSizeInit = Math.Max(16, Math.Min(32, ps.GetInteger("SelectionFilterIconSize", 18)));
        bool selStretchInit = ps.GetBool("SelectionFilterStretchButtons", true);
        bool checkedColorInit = ps.GetBool("SelectionFilterUseCheckedColor", false);

        // A new prompt is built each pass so that its option values show what the previous pass
        // just saved.
        var go = new Rhino.Input.Custom.GetOption();
        go.SetCommandPrompt("OSnap / Selection Filter button settings");
        // Enter yields GetResult.Nothing, which is the normal way to leave the loop.
        go.AcceptNothing(true);
        int osDisplayOption = go.AddOptionList("OSnapDisplay", names, osDisplayIdx);
        var osIconSizeOpt = new OptionInteger(osIconSizeInit, 16, 32);
        int osIconSizeOption = go.AddOptionInteger("OSnapIconSize", ref osIconSizeOpt);
        var osStretchOpt = new OptionToggle(osStretchInit, "Off", "On");
        int osStretchOption = go.AddOptionToggle("OSnapStretch", ref osStretchOpt);

        int selDisplayOption = go.AddOptionList("FilterDisplay", names, selDisplayIdx);
        var selIconSizeOpt = new OptionInteger(selIconSizeInit, 16, 32);
        int selIconSizeOption = go.AddOptionInteger("FilterIconSize", ref selIconSizeOpt);
        var selStretchOpt = new OptionToggle(selStretchInit, "Off", "On");
        int selStretchOption = go.AddOptionToggle("FilterStretch", ref selStretchOpt);
        var checkedColorOpt = new OptionToggle(checkedColorInit, "Off", "On");
        int selUseCheckedColorOption = go.AddOptionToggle("FilterCheckedColor", ref checkedColorOpt);
        int selPickLightCheckedColorOption = go.AddOption("FilterLightColor");
        int selPickDarkCheckedColorOption = go.AddOption("FilterDarkColor");
        int selResetBasicColorsOption = go.AddOption("ResetFilterColors");

        GetResult res = go.Get();
        if (res == GetResult.Nothing)
          return Result.Success;
        if (res != GetResult.Option)
          return go.CommandResult();

        // Indexes are compared against those returned by this pass's Add calls.
        int idx = go.OptionIndex();
        if (idx == osDisplayOption)
        {
          // CurrentListOptionIndex is a position in names, and therefore also in DisplayValues.
          ps.SetEnumValue("OSnapButtonDisplay", DisplayValues[go.Option().CurrentListOptionIndex]);
        }
        else if (idx == osIconSizeOption)
        {
          ps.SetInteger("OSnapIconSize", osIconSizeOpt.CurrentValue);
        }
        else if (idx == osStretchOption)
        {
          ps.SetBool("OSnapStretchButtons", osStretchOpt.CurrentValue);
        }
        else if (idx == selDisplayOption)
        {
          ps.SetEnumValue("SelectionFilterButtonDisplay", DisplayValues[go.Option().CurrentListOptionIndex]);
        }
        else if (idx == selIconSizeOption)
        {
          ps.SetInteger("SelectionFilterIconSize", selIconSizeOpt.CurrentValue);
        }
        else if (idx == selStretchOption)
        {
          ps.SetBool("SelectionFilterStretchButtons", selStretchOpt.CurrentValue);
        }
        else if (idx == selUseCheckedColorOption)
        {
          ps.SetBool("SelectionFilterUseCheckedColor", checkedColorOpt.CurrentValue);
        }
        else if (idx == selPickLightCheckedColorOption)
        {
          PickFilterCheckedColor(false);
        }
        else if (idx == selPickDarkCheckedColorOption)
        {
          PickFilterCheckedColor(true);
        }
        else if (idx == selResetBasicColorsOption)
        {
          // Removes both stored theme colors, so later reads no longer find a saved value.
          ps.DeleteItem("SelectionFilterCheckedColorLight");
          ps.DeleteItem("SelectionFilterCheckedColorDark");
        }

        // Runs after every handled option, so open panels show the change before the next prompt
        // appears.
        OSnapPanel.RefreshOpenPanels();
        SelectionFilterUi.RefreshOpenPanels();
      }
    }

    /// <summary>Pick highlight color for checked Selection Filter buttons (persisted).</summary>
    static void PickFilterCheckedColor(bool darkMode)
    {
      string key = darkMode ? "SelectionFilterCheckedColorDark" : "SelectionFilterCheckedColorLight";
      // The dialog starts from the color currently in effect for the chosen theme.
      var color = OSnapButtonToggle.GetSelectionFilterCheckedColor(darkMode).ToSystemDrawing();
      string prompt = darkMode ? "Selection Filter checked color (dark theme)" : "Selection Filter checked color (light theme)";
      // The setting is written only when the dialog reports that the user confirmed a color.
      if (Dialogs.ShowColorDialog(ref color, false, prompt))
        PersistentSettings.RhinoAppSettings.SetColor(key, color);
    }
  }
}
