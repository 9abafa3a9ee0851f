// Stand-in for the host's toggle buttons of the object-snap and selection-filter panels.
namespace Rhino.UI.DialogPanels
{
  public static class OSnapButtonToggle
  {
    /// <summary>The highlight of checked selection-filter buttons for the light or dark theme: the stored colour, else the theme's default.</summary>
    public static Eto.Drawing.Color GetSelectionFilterCheckedColor(bool darkMode)
    {
      var fallback = darkMode ? System.Drawing.Color.FromArgb(40, 90, 160) : System.Drawing.Color.FromArgb(170, 205, 245);
      var color = PersistentSettings.RhinoAppSettings.GetColor(darkMode ? "SelectionFilterCheckedColorDark" : "SelectionFilterCheckedColorLight", fallback);
      return Eto.Drawing.Color.FromArgb(color.R, color.G, color.B, color.A);
    }
  }
}
