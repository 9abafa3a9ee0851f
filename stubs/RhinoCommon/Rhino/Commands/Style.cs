// Stand-in for the host's command styles.
using System;

namespace Rhino.Commands
{
  [Flags]
  public enum Style
  {
    None = 0,
    Hidden = 1,
    ScriptRunner = 2,
    Transparent = 4,
    DoNotRepeat = 8,
    NotUndoable = 16,
    Scriptable = 32,
    TestCommand = 64,
    Command = 128
  }
}
