namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// Base for commands on the active code: usable when there is one and the editor is not running,
/// debugging or profiling it.
/// </summary>
public abstract class WithCodeCommand : BaseCommand
{
  public override StateScope StateScope { get; } = StateScope.AnyEditor;

  public override void UpdateState(RCE rce)
  {
    Enabled = rce.ActiveState.CurrentState == EditorState.Ready
      && rce.ActiveState.ActiveCode is not null;
  }
}
