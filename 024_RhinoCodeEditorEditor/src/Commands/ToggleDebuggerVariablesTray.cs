/*
 * Binds the variables console tray to ConsoleDebugTrayToggleCommand with a localized title and
 * description; toggling and enablement come from that base.
 */
using Rhino.UI;
using RhinoCodeEditor.Editor.Panels;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.toggleVariablesTray")]
internal sealed class ToggleDebuggerVariablesTray : ConsoleDebugTrayToggleCommand
{
  #region Initialization

  public ToggleDebuggerVariablesTray() : base(ConsoleTray.Variables)
  {
    Title = Localization.LocalizeString("Toggle Variables Tray", 131);
    Description = Localization.LocalizeString("Toggle variables tray", 132);
  }

  #endregion Initialization
}
