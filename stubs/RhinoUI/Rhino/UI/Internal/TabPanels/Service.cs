// Stand-in for the host's tab panel service: its factory reset drops the panels' saved customizations.
namespace Rhino.UI.Internal.TabPanels
{
  public static class Service
  {
    public static void FactoryResetSettings()
    {
      TabPanelSettings.Settings.DeleteChild(TabPanelSettings.SettingsKey);
    }
  }
}
