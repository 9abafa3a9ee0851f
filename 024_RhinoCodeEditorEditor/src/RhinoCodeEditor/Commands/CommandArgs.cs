namespace RhinoCodeEditor.Commands;

/// <summary>
/// What a command is run with, beyond the editor: the arguments of a bound command.
/// </summary>
public class CommandArgs
{
  public static CommandArgs Empty { get; } = new CommandArgs();

  public object Value { get; }

  public CommandArgs() { }

  public CommandArgs(object value) => Value = value;
}
