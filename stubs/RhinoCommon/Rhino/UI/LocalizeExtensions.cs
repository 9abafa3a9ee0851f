// Stand-in for the host's string localisation extension: the program runs in English.
namespace Rhino.UI
{
  public static class LocalizeExtensions
  {
    /// <summary>The string in the user's language: here the English string itself.</summary>
    public static string Localize(this string english) { return english; }
  }
}
