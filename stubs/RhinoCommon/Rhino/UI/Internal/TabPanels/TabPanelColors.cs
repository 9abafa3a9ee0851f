// Stand-in for the host's panel colours (the light theme).
namespace Rhino.UI.Internal.TabPanels
{
  public static class TabPanelColors
  {
    public static Eto.Drawing.Color BackgroundColor => ThemeSettings.Content.Background;
    public static Eto.Drawing.Color TextColor => ThemeSettings.Content.Text.Enabled;
    public static Eto.Drawing.Color FrameBackgroundColor => ThemeSettings.Frame.Background;
  }
}
