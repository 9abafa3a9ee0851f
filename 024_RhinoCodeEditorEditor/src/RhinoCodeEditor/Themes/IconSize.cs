namespace RhinoCodeEditor.Themes;

/// <summary>
/// Icon sizes in pixels: compact for trees and lists, default for tool bars.
/// </summary>
public enum IconSize
{
  Compact = 16,
  Default = 24,
  Large = 32
}
