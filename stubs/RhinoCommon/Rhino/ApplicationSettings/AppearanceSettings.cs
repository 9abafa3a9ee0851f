// Stand-in for the host's appearance settings: the program runs in English.
namespace Rhino.ApplicationSettings
{
  public static class AppearanceSettings
  {
    /// <summary>The language of the user interface, as a Windows locale id (1033: English, United States).</summary>
    public static int LanguageIdentifier => 1033;
  }
}
