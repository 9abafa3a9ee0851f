namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// A command run with arguments: they are set while it runs (see ArgsProvider).
/// </summary>
public interface ICommandWithArgs<TArgs> where TArgs : struct
{
  TArgs? Arguments { get; set; }
}
