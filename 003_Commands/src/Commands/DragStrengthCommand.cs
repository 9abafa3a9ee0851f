/*
 * Opens the DragStrength panel when run interactively. When scripted, it offers command-line
 * options that mirror the panel and writes drag strength settings through native calls. Each
 * native call takes a set flag: false reads the current value, true writes the given one. On every
 * option click the code compares each option with the live value and writes only what differs. The
 * constructor stores the instance in a static property.
 */
using Rhino;
using Rhino.UI;
using Rhino.UI.Internal.TabPanels;
using Rhino.Ui.Internal.DockBars;
using Rhino.Input.Custom;
using Rhino.Commands;

namespace Commands.Commands
{
  [System.Runtime.InteropServices.Guid("14FA531B-CD61-47E9-820B-1D295D9DD8F4")]
  public class DragStrengthCommand : Rhino.Commands.Command
  {
    /// <summary>
    /// Gets the command name.
    /// </summary>
    public override string EnglishName
    {
      get { return LOC.COMMANDNAME("DragStrength"); }
    }

    /// <summary>
    /// Gets the DragStrengthCommand singleton instance.
    /// </summary>
    public static DragStrengthCommand Instance { get; set; }

    /// <summary>
    /// Gets the DragStrengthCommand command constructor.
    /// </summary>
    public DragStrengthCommand()
    {
      // Every construction overwrites Instance, so it refers to the most recently created command
      // object.
      Instance = this;
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      // Is the DragStrengthPanel panel open?
      var panel_open = TabPanelDockBars.IsVisible(doc.RuntimeSerialNumber, typeof(DragStrengthPanel).GUID);

      // Interactive runs only open the panel and fall through to return Success.
      if (RunMode.Scripted != mode)
        TabPanelDockBars.Show(doc, typeof(DragStrengthPanel).GUID, true);

      else
      {
        // Setup command options.
        var show_panel_toggle = new OptionToggle(panel_open, Rhino.UI.Localization.LocalizeCommandOptionValue("No", 1470), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 1472));
        // Initial values are read from the native settings; the option bounds keep both strengths
        // between 0.1 and 100.
        var drag_strength = new OptionDouble(UnsafeNativeMethods.CRhDragStrength_DragStrength(false, 0.0), 0.1, 100.0);
        var normal_drag_strength_toggle = new OptionToggle(UnsafeNativeMethods.CRhDragStrength_NormalDragStrengthEnabled(false, false), Rhino.UI.Localization.LocalizeCommandOptionValue("No", 1470), Rhino.UI.Localization.LocalizeCommandOptionValue("Yes", 1472));
        var normal_drag_strength = new OptionDouble(UnsafeNativeMethods.CRhDragStrength_NormalDragStrength(false, 0.0), 0.1, 100.0);

        // Get user input.
        var go = new GetOption();
        go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Choose drag strength option. Press Enter when done", 2432));
        go.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("ShowDialog", 1451), ref show_panel_toggle);
        go.AddOptionDouble(Rhino.UI.Localization.LocalizeCommandOptionName("DragStrength", 1453), ref drag_strength);
        go.AddOptionToggle(Rhino.UI.Localization.LocalizeCommandOptionName("NormalDragStrength", 1318), ref normal_drag_strength_toggle);
        go.AddOptionDouble(Rhino.UI.Localization.LocalizeCommandOptionName("NormalStrength", 1319), ref normal_drag_strength);
        // Pressing Enter without choosing an option ends the loop.
        go.AcceptNothing(true);

        while (true)
        {
          go.Get();
          // Any non-option result (Enter, cancel) ends the loop; values written on earlier clicks
          // stay applied.
          if (go.Result() != Rhino.Input.GetResult.Option)
            break;

          // Set the DragStrengthPanel visibility state.
          TabPanelDockBars.Show(doc, typeof(DragStrengthPanel).GUID, show_panel_toggle.CurrentValue);

          // Set the Dragstrength value.
          if (drag_strength.CurrentValue != UnsafeNativeMethods.CRhDragStrength_DragStrength(false, 0.0))
            UnsafeNativeMethods.CRhDragStrength_DragStrength(true, drag_strength.CurrentValue);

          // Set the NormalDragstrength toggle state.
          if (normal_drag_strength_toggle.CurrentValue != UnsafeNativeMethods.CRhDragStrength_NormalDragStrengthEnabled(false, false))
            UnsafeNativeMethods.CRhDragStrength_NormalDragStrengthEnabled(true, normal_drag_strength_toggle.CurrentValue);

          // Set the NormalDragstrength value.
          if (normal_drag_strength.CurrentValue != UnsafeNativeMethods.CRhDragStrength_NormalDragStrength(false, 0.0))
            UnsafeNativeMethods.CRhDragStrength_NormalDragStrength(true, normal_drag_strength.CurrentValue);
        }

        TabPanelDockBars.Show(doc, typeof(DragStrengthCommand).GUID, true);

        // Any result other than Cancel is passed through; Cancel falls through to the Success
        // return below.
        if (go.CommandResult() != Result.Cancel)
          return go.CommandResult();
      }
      return Result.Success;
    }
  }
}
