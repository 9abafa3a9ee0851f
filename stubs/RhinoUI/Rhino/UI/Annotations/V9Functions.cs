// Stand-in for the host's annotation text switches (the newer text engine and lists in dimensions), kept in the application settings.
namespace Rhino.UI.Annotations
{
  public static class V9Functions
  {
    public static bool GetAnnotationTextV9IsEnabled() { return PersistentSettings.RhinoAppSettings.GetBool("AnnotationTextV9IsEnabled", false); }
    public static void SetAnnotationTextV9IsEnabled(bool enabled) { PersistentSettings.RhinoAppSettings.SetBool("AnnotationTextV9IsEnabled", enabled); }
    public static bool GetShowListsInDimensions() { return PersistentSettings.RhinoAppSettings.GetBool("ShowListsInDimensions", false); }
    public static void SetShowListsInDimensions(bool show) { PersistentSettings.RhinoAppSettings.SetBool("ShowListsInDimensions", show); }
  }
}
