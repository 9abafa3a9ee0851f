/*
 * Binds the watch console tray to ConsoleDebugTrayToggleCommand with a localized title and
 * description; toggling and enablement come from that base.
 */
using Rhino.UI;
using RhinoCodeEditor.Editor.Panels;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.toggleVariableWatchTray")]
internal sealed class ToggleDebuggerVariableWatchTray : ConsoleDebugTrayToggleCommand
{
  #region Initialization

  public ToggleDebuggerVariableWatchTray() : base(ConsoleTray.Watch)
  {
    Title = Localization.LocalizeString("Toggle Watch Tray", 133);
    Description = Localization.LocalizeString("Toggle watch tray", 135);
  }

  #endregion Initialization
}
