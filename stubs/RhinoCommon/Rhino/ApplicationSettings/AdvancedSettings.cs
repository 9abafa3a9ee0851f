// Stand-in for the host's advanced settings: the theme follows the system's unless the user chose one.
namespace Rhino.ApplicationSettings
{
  public static class AdvancedSettings
  {
    /// <summary>True when the user chose the dark theme, false for the light one, null while it follows the system.</summary>
    public static bool? DarkMode { get; set; }
    /// <summary>Makes the theme follow the system's again.</summary>
    public static void SetDarkModeToSystemValue() { DarkMode = null; }
  }
}
