// Stand-in for the host's number parsing settings.
namespace Rhino.Input
{
  public class StringParserSettings
  {
    public StringParserSettings() { }
    /// <summary>
    /// Stored only: this stub's parser never evaluates addition, unlike the host's.
    /// </summary>
    public bool ParseAddition { get; set; } = true;
    public bool ParseDegrees { get; set; }
    public bool ParseScientificENotation { get; set; } = true;
    public bool ParseLeadingWhiteSpace { get; set; } = true;
    public static StringParserSettings DefaultParseSettings => new StringParserSettings();
    public static StringParserSettings ParseSettingsDegrees => new StringParserSettings { ParseDegrees = true };
    public static StringParserSettings ParseSettingsDoubleNumber => new StringParserSettings();
  }
}
