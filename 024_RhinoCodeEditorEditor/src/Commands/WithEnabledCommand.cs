namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// Base for commands that are always usable.
/// </summary>
public abstract class WithEnabledCommand : BaseCommand
{
  protected WithEnabledCommand() { }

  protected WithEnabledCommand(string id) : base(id) { }

  public override void UpdateState(RCE rce) => Enabled = true;
}
