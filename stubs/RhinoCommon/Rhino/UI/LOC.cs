// Stand-in for the host's localisation markers: the program runs in English.
namespace Rhino.UI
{
  /// <summary>
  /// Each gives the English text untranslated; Rhino gives the current language's translation.
  /// </summary>
  public static class LOC
  {
    public static string COMMANDNAME(string english) { return english; }
    public static string STR(string english) { return english; }
    public static string STR(string english, string assemblyOrContext) { return english; }
    public static string STR(string english, object assemblyOrObject) { return english; }
    public static LocalizeStringPair CON(string english) { return new LocalizeStringPair(english, english); }
    public static LocalizeStringPair COV(string english) { return new LocalizeStringPair(english, english); }
    public static string COMMANDOPTIONNAME(string english) { return english; }
    public static string COMMANDOPTIONVALUE(string english) { return english; }
  }
}
