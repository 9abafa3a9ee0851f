// Stand-in for the host's Rhino.UI.Localization: the program runs in English, so a string is its own translation.
namespace Rhino.UI
{
  public static class Localization
  {
    public static string LocalizeString(string english, int contextId) => english;
    /// <summary>A string the host keeps for common captions.</summary>
    public static string GetString(LocalizationStringEnum id) => id == LocalizationStringEnum.AutoControlCaption ? "Auto" : id.ToString();
    /// <summary>The number as the program shows numbers (in English: invariant digits, up to 15 significant).</summary>
    public static string FormatNumber(double value) => value.ToString("G15", System.Globalization.CultureInfo.InvariantCulture);
    public static string LocalizeString(string english, object assemblyOrObject, int contextId) => english;
    public static LocalizeStringPair LocalizeCommandOptionName(string english, int contextId) => new LocalizeStringPair(english, english);
    public static LocalizeStringPair LocalizeCommandOptionName(string english, object assemblyOrObject, int contextId) => new LocalizeStringPair(english, english);
    public static LocalizeStringPair LocalizeCommandOptionValue(string english, int contextId) => new LocalizeStringPair(english, english);
    public static LocalizeStringPair LocalizeCommandOptionValue(string english, object assemblyOrObject, int contextId) => new LocalizeStringPair(english, english);
    public static string LocalizeCommandName(string english, int contextId) => english;
    public static string LocalizeCommandName(string english, object assemblyOrObject, int contextId) => english;
  }
}
