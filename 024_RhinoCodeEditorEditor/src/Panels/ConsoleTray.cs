namespace RhinoCodeEditor.Editor.Panels;

/// <summary>
/// The tray shown in the editor's console: none, the run output, the problems of the active code,
/// or one of the debugger's trays.
/// </summary>
public enum ConsoleTray
{
  Hidden,
  Output,
  Problems,
  Breakpoints,
  CallStack,
  Variables,
  Watch
}
