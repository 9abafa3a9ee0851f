using System;

namespace RhinoCodeEditor;

/// <summary>
/// The state changes a command follows: it is updated when a change of its scope happens.
/// </summary>
[Flags]
public enum StateScope
{
  None = 0,
  CurrentStateChange = 1,
  ActiveCodeChange = 2,
  CodeTextChange = 4,
  CodeDiagnosticsChange = 8,
  CodeProfilerChange = 16,
  CodeDebuggerBreakpointsChange = 32,
  AnyEditor = CurrentStateChange | ActiveCodeChange,
  Any = 0xFF
}
