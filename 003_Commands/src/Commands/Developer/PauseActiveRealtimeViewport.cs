/*
 * Provides two commands that change a state of the active view's realtime display mode: one pauses
 * or resumes it, the other locks or unlocks it. The shared base runs the prompt, turns the chosen
 * option into an Action, and passes that with the display mode to the subclass's
 * ToggleStateFunction, which sets the flag.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Display;
using Rhino.Render;
using Rhino.UI;
using System;

namespace Commands.Commands.Developer
{
  public abstract class BaseToggleActiveViewportStateCommand : Command
  {
    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var view = doc.Views.ActiveView;
      var display_mode = view.RealtimeDisplayMode;

      // A view not drawn by a realtime display mode has no such state to change, so the command
      // ends with Nothing.
      if (display_mode is null) { RhinoApp.WriteLine(Rhino.UI.Localization.LocalizeString("Active view isn't in a realtime display mode", 1726)); return Result.Nothing; }

      var go = new Rhino.Input.Custom.GetOption();
      var disableoption = go.AddOption(DisableString);
      var enableoption = go.AddOption(EnableString);
      var toggleoption = go.AddOption(ToggleString);
      go.AcceptNothing(true);
      go.EnableTransparentCommands(false);
      go.SetCommandPrompt(Rhino.UI.Localization.LocalizeString("Action", 1183));
      go.Get();
      var res = go.CommandResult();

      // Both a picked option and a bare Enter get past this check; Enter is treated as Toggle
      // below.
      if ((res == Result.Success || res == Result.Nothing) && (go.Result() == Rhino.Input.GetResult.Option || go.Result() == Rhino.Input.GetResult.Nothing))
      {
        // With Enter no option is picked, so Option() is null and the index falls back to the
        // toggle option.
        var option_selected_index = go.Option()?.Index ?? toggleoption;
        Action action = Action.Toggle;
        if (option_selected_index == enableoption)
            action = Action.Enable;
        else if(option_selected_index == disableoption)
            action = Action.Disable;

        if(ToggleStateFunction(display_mode, action))
          return Result.Success;
      }

      return Result.Nothing;
    }

    /// <summary>
    /// Subclasses apply the action and return true when a display mode was given; false makes the
    /// command end with Nothing.
    /// </summary>
    public abstract bool ToggleStateFunction(RealtimeDisplayMode dm, Action action);

    public abstract LocalizeStringPair EnableString { get; }
    public abstract LocalizeStringPair DisableString { get; }
    /// <summary>
    /// Toggle is shared by every subclass; only the enable and disable labels differ.
    /// </summary>
    public LocalizeStringPair ToggleString { get; } = new LocalizeStringPair("Toggle", Rhino.UI.Localization.LocalizeString("Toggle", 658));

    public enum Action
    {
      Toggle,
      Enable,
      Disable,
    }
  }


  public class PauseActiveRealtimeViewport : BaseToggleActiveViewportStateCommand
  {
    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("TogglePausedActiveRealtimeViewport");

    public override LocalizeStringPair DisableString { get; } = new LocalizeStringPair("Suspend", Rhino.UI.Localization.LocalizeString("Suspend", 1805));

    public override LocalizeStringPair EnableString { get; } = new LocalizeStringPair("Resume", Rhino.UI.Localization.LocalizeString("Resume", 1806));

    /// <summary>
    /// Enable resumes (Paused = false), Disable suspends (Paused = true), and Toggle flips the
    /// current flag.
    /// </summary>
    public override bool ToggleStateFunction(RealtimeDisplayMode dm, Action action)
    {
      if (dm != null)
      {
        switch (action)
        {
          case Action.Toggle: dm.Paused = !dm.Paused; break;
          case Action.Disable: dm.Paused = true; break;
          case Action.Enable: dm.Paused = false; break;
        }
        return true;
      }
      return false;
    }
  }

  public class LockActiveRealtimeViewport : BaseToggleActiveViewportStateCommand
  {

    public override string EnglishName => Rhino.UI.LOC.COMMANDNAME("ToggleLockedActiveRealtimeViewport");

    public override LocalizeStringPair DisableString { get; } = new LocalizeStringPair("Lock", Rhino.UI.Localization.LocalizeString("Lock", 1807));

    public override LocalizeStringPair EnableString { get; } = new LocalizeStringPair("Unlock", Rhino.UI.Localization.LocalizeString("Unlock", 1808));

    /// <summary>
    /// Here Disable is offered as Lock and sets Locked, Enable is offered as Unlock and clears it,
    /// and Toggle flips it.
    /// </summary>
    public override bool ToggleStateFunction(RealtimeDisplayMode dm, Action action)
    {
      if (dm != null)
      {
        switch (action)
        {
          case Action.Toggle: dm.Locked = !dm.Locked; break;
          case Action.Disable: dm.Locked = true; break;
          case Action.Enable: dm.Locked = false; break;
        }
        return true;
      }
      return false;
    }
  }
}
