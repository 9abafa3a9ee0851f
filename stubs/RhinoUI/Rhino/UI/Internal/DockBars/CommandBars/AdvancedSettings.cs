// Stand-in for the host's advanced settings as the command bar reads them: the "AdvancedSettings"
// section of the application's settings (where CommandPanels keeps UseEtoCommandUI).
namespace Rhino.UI.Internal.DockBars.CommandBars
{
  public static class AdvancedSettings
  {
    public static PersistentSettings Settings => PersistentSettings.RhinoAppSettings.AddChild("AdvancedSettings");
  }
}
