/*
 * Toggles the breakpoints console tray, enabled only while the editor is loaded and the active
 * code's language can trace.
 */
using Rhino.UI;
using RhinoCodeEditor.Editor.Panels;

namespace RhinoCodeEditor.Editor.Commands;

[Attributes.CommandId("editor.toggleBreakpointsTray")]
internal sealed class ToggleDebuggerBreakpointsTray : ConsoleTrayToggleCommand
{
  #region Initialization

  public ToggleDebuggerBreakpointsTray() : base(ConsoleTray.Breakpoints)
  {
    Title = Localization.LocalizeString("Toggle Breakpoints Tray", 127);
    Description = Localization.LocalizeString("Toggle breakpoints tray", 128);
  }

  #endregion Initialization

  #region Methods

  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    // Unloaded and Unloading override whatever the base set.
    if (rce.ActiveState.CurrentState is EditorState.Unloaded or EditorState.Unloading)
    {
      Enabled = false;
      return;
    }

    // Overwrites the base result rather than narrowing it, so the language's trace capability
    // alone decides; no active code disables it.
    Enabled = rce.ActiveState.ActiveCode?.Code is { } code &&
        code.Language.Capabilities.CanTrace;
  }

  #endregion Methods
}
