using Eto.Forms;
using RhinoCodeEditor.Themes;

namespace RhinoCodeEditor.Controls;

/// <summary>
/// A pixel layout in the colours of the active theme.
/// </summary>
public class BasePixelLayout : PixelLayout
{
  public BasePixelLayout() => UpdateTheme();

  public void UpdateTheme() => BackgroundColor = ThemeRegistry.ActiveTheme.PanelColor;
}
