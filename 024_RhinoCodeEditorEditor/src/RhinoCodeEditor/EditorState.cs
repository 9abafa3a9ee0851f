namespace RhinoCodeEditor;

/// <summary>
/// What the editor is doing: commands enable and disable themselves by it.
/// </summary>
public enum EditorState
{
  Unloaded,
  Loading,
  Ready,
  RunningCode,
  DebuggingCode,
  ProfilingCode,
  Unloading
}
