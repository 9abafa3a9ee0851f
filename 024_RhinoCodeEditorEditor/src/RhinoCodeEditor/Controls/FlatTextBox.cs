using Eto.Drawing;
using Eto.Forms;
using RhinoCodeEditor.Themes;

namespace RhinoCodeEditor.Controls;

/// <summary>
/// A text box without a border, in the colours of the active theme.
/// </summary>
public class FlatTextBox : TextBox
{
  /// <summary>
  /// The room kept around the text.
  /// </summary>
  public Padding Padding { get; set; }

  public FlatTextBox()
  {
    ShowBorder = false;
    UpdateTheme();
  }

  public void UpdateTheme()
  {
    BackgroundColor = ThemeRegistry.ActiveTheme.BackgroundColor;
    TextColor = ThemeRegistry.ActiveTheme.ActiveTextColor;
  }
}
