/*
 * Binds the call stack console tray to ConsoleDebugTrayToggleCommand with a localized title and
 * description; toggling and enablement come from that base.
 */
using Rhino.UI;
using RhinoCodeEditor.Editor.Panels;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.toggleCallStackTray")]
internal sealed class ToggleDebuggerCallStackTray : ConsoleDebugTrayToggleCommand
{
  #region Initialization

  public ToggleDebuggerCallStackTray() : base(ConsoleTray.CallStack)
  {
    Title = Localization.LocalizeString("Toggle Call Stack Tray", 129);
    Description = Localization.LocalizeString("Toggle call stack tray", 130);
  }

  #endregion Initialization
}
