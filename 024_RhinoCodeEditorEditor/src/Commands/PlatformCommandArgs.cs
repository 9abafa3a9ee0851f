/*
 * Wraps a platform as command arguments; TryGetPlatform returns true whenever the command has
 * arguments set, yielding their platform, and otherwise returns false with null.
 */
using Rhino.Runtime.Code.Platform;

namespace RhinoCodeEditor.Editor.Commands;

internal readonly struct PlatformCommandArgs
{
  public static bool TryGetPlatform(ICommandWithArgs<PlatformCommandArgs> command, out IPlatform platform)
  {
    platform = null;
    if (command.Arguments is { } args)
    {
      platform = args.Platform;
      return true;
    }
    return false;
  }

  public IPlatform Platform { get; }
  public PlatformCommandArgs(IPlatform platform) => Platform = platform;
}
