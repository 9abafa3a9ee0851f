/*
 * Toggles one console tray: a shown console already on this tray is hidden; otherwise the tray is
 * selected and the console shown, and Highlighted tracks whether this tray is visible.
 */
using RhinoCodeEditor.Editor.Panels;

namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// Shows a tray of the console, or hides the console when that tray is shown already.
/// </summary>
public abstract class ConsoleTrayToggleCommand : BaseCommand
{
  public ConsoleTray Tray { get; }

  public override OptionsScope OptionsScope { get; } = OptionsScope.LayoutOptions;

  protected ConsoleTrayToggleCommand(ConsoleTray tray) => Tray = tray;

  public override void ExecuteWith(RCE rce)
  {
    // Example: console hidden, Output active, this tray Output: shown is false, so Output is
    // selected and the console shown, giving Highlighted true.
    var shown = rce.ActiveOptions.ShowConsole && rce.Console.ActiveTray == Tray;
    if (shown)
      rce.ActiveOptions.ShowConsole = false;
    else
    {
      rce.Console.ActiveTray = Tray;
      rce.ActiveOptions.ShowConsole = true;
    }
    UpdateOptions(rce);
  }

  public override void UpdateOptions(RCE rce) => Highlighted = rce.ActiveOptions.ShowConsole && rce.Console.ActiveTray == Tray;

  public override void UpdateState(RCE rce)
  {
    Enabled = rce.ActiveState.CurrentState is not (EditorState.Unloaded or EditorState.Unloading)
      && rce.ActiveState.ActiveCode is not null;
  }
}
