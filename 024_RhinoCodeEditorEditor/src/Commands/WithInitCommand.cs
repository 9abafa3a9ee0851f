namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// Base for commands usable once the editor is loaded, whatever it is doing.
/// </summary>
public abstract class WithInitCommand : BaseCommand
{
  public override void UpdateState(RCE rce)
  {
    Enabled = rce.ActiveState.CurrentState is not (EditorState.Unloaded or EditorState.Unloading or EditorState.Loading);
  }
}
