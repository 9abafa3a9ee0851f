// Stand-in for the host's tab panel settings: whether the newer tab panel system is on, kept in the application settings.
namespace Rhino.UI.Internal.TabPanels
{
  public static class TabPanelSettings
  {
    /// <summary>The settings the tab panels keep their customizations under, in the child named SettingsKey.</summary>
    public static PersistentSettings Settings => PersistentSettings.RhinoAppSettings;
    public const string SettingsKey = "TabPanels";
    const string Prefix = "Rhino.Options.TabPanels.";
    public static bool UseNewTabPanels
    {
      get => PersistentSettings.RhinoAppSettings.GetBool(Prefix + nameof(UseNewTabPanels), true);
      private set => PersistentSettings.RhinoAppSettings.SetBool(Prefix + nameof(UseNewTabPanels), value);
    }
    public static bool UseEtoRibbonBar
    {
      get => PersistentSettings.RhinoAppSettings.GetBool(Prefix + nameof(UseEtoRibbonBar), false);
      set => PersistentSettings.RhinoAppSettings.SetBool(Prefix + nameof(UseEtoRibbonBar), value);
    }
    /// <summary>Turns the newer tab panels on for the next start.</summary>
    public static void EnableNewTabPanels() { UseNewTabPanels = true; }
    /// <summary>Turns the newer tab panels off for the next start.</summary>
    public static void DisableNewTabPanels() { UseNewTabPanels = false; }
  }
}
