namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// Base for commands that run the active code: usable when its language can run it.
/// </summary>
public abstract class WithCodeExecutableCommand : WithCodeCommand
{
  public override void UpdateState(RCE rce)
  {
    base.UpdateState(rce);
    if (rce.ActiveState.ActiveCode?.Code is { } code)
      Enabled &= code.CanRun;
  }
}
