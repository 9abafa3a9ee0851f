namespace RhinoCodeEditor.Themes;

/// <summary>
/// How an icon is drawn: as is, lit (a highlighted command) or greyed (a disabled one).
/// </summary>
public enum IconStyle
{
  Default,
  Highlighted,
  Disabled
}
