using System;

namespace RhinoCodeEditor.Editor.Commands;

/// <summary>
/// Sets a command's arguments for as long as it is not disposed, then clears them.
/// </summary>
public readonly struct ArgsProvider<TArgs> : IDisposable where TArgs : struct
{
  readonly ICommandWithArgs<TArgs> _command;

  public ArgsProvider(ICommandWithArgs<TArgs> command, TArgs args)
  {
    _command = command;
    _command.Arguments = args;
  }

  public void Dispose() => _command.Arguments = null;
}
