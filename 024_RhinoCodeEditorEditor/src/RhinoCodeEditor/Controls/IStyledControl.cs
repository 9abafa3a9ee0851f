namespace RhinoCodeEditor.Controls;

/// <summary>
/// A control of the editor that restyles itself from the editor's theme.
/// </summary>
public interface IStyledControl
{
  StyleScope StyleScope { get; }

  void UpdateStyle(RCE rce);
}
