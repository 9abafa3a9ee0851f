namespace RhinoCodeEditor.Editor.Panels;

/// <summary>
/// The tray shown in the editor's browser side panel.
/// </summary>
public enum BrowsersTray
{
  Explorer,
  Templates,
  Examples,
  Help,
  Search
}
