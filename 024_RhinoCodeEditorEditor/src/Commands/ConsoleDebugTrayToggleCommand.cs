using RhinoCodeEditor.Editor.Panels;

namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// A debugger tray of the console: usable while the active code is being debugged.
/// </summary>
public abstract class ConsoleDebugTrayToggleCommand : ConsoleTrayToggleCommand
{
  protected ConsoleDebugTrayToggleCommand(ConsoleTray tray) : base(tray) { }

  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    Enabled &= rce.ActiveState.CurrentState == EditorState.DebuggingCode;
  }
}
