// Stand-in for the host's toolbar settings: which toolbar and window layout systems are in use, kept in the application settings.
namespace Rhino.UI.Internal.TabPanels
{
  public static class ToolbarSettings
  {
    const string Prefix = "Rhino.Options.TabPanels.";
    public static bool UseNewToolbars
    {
      get => PersistentSettings.RhinoAppSettings.GetBool(Prefix + nameof(UseNewToolbars), true);
      set => PersistentSettings.RhinoAppSettings.SetBool(Prefix + nameof(UseNewToolbars), value);
    }
    public static bool UseNewWindowLayouts
    {
      get => PersistentSettings.RhinoAppSettings.GetBool(Prefix + nameof(UseNewWindowLayouts), false);
      set => PersistentSettings.RhinoAppSettings.SetBool(Prefix + nameof(UseNewWindowLayouts), value);
    }
  }
}
