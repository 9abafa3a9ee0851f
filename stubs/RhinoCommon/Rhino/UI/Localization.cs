// Stand-in for the host's Rhino.UI.Localization: the program runs in English, so a string is its own translation.
namespace Rhino.UI
{
  public static class Localization
  {
    public static string LocalizeString(string english, int contextId) => english;
    /// <summary>The name of the unit system (capitalized, singular or abbreviated as asked).</summary>
    public static string UnitSystemName(UnitSystem units, bool capitalize, bool singular, bool abbreviate) { return RhinoDoc.UnitSystemName(units, capitalize, singular, abbreviate, null); }
    /// <summary>A string the host keeps for common captions.</summary>
    public static string GetString(LocalizationStringEnum id) => id == LocalizationStringEnum.AutoControlCaption ? "Auto" : id.ToString();
    /// <summary>The number as the program shows numbers (in English: invariant digits, up to 15 significant).</summary>
    public static string FormatNumber(double value) => value.ToString("G15", System.Globalization.CultureInfo.InvariantCulture);
    /// <summary>A distance in the style's length precision (decimal), with the unit name when asked.</summary>
    public static string FormatDistanceAndTolerance(double distance, UnitSystem units, DocObjects.DimensionStyle dimStyle, bool alternate)
    {
      int precision = dimStyle == null ? 2 : alternate ? dimStyle.AlternateLengthResolution : dimStyle.LengthResolution;
      return FormatNumber(distance, units, DistanceDisplayMode.Decimal, precision, false);
    }
    /// <summary>A distance in the unit system: decimal with the given digits after the point, fractional to the nearest
    /// 1/2^precision, or feet and inches; with the unit's abbreviation appended when asked.</summary>
    public static string FormatNumber(double value, UnitSystem units, DistanceDisplayMode mode, int precision, bool appendUnitSystemName)
    {
      var inv = System.Globalization.CultureInfo.InvariantCulture;
      string text;
      if (mode == DistanceDisplayMode.Decimal)
        text = value.ToString("F" + System.Math.Max(0, precision), inv);
      else
      {
        if (mode == DistanceDisplayMode.FeetInches && units == UnitSystem.Feet) { value *= 12; units = UnitSystem.Inches; }
        int denominator = 1 << System.Math.Max(0, System.Math.Min(precision, 8));
        long total = (long)System.Math.Round(System.Math.Abs(value) * denominator);
        long whole = total / denominator, numerator = total % denominator, d = denominator;
        while (numerator != 0 && numerator % 2 == 0) { numerator /= 2; d /= 2; }
        string sign = value < 0 && total != 0 ? "-" : "";
        if (mode == DistanceDisplayMode.FeetInches && units == UnitSystem.Inches)
        {
          text = sign + (whole / 12).ToString(inv) + "'-" + (whole % 12).ToString(inv) + (numerator != 0 ? " " + numerator.ToString(inv) + "/" + d.ToString(inv) : "") + "\"";
          return text;
        }
        text = sign + (numerator == 0 ? whole.ToString(inv) : (whole != 0 ? whole.ToString(inv) + " " : "") + numerator.ToString(inv) + "/" + d.ToString(inv));
      }
      if (appendUnitSystemName) text += " " + RhinoDoc.UnitAbbreviation(units);
      return text;
    }
    public static string LocalizeString(string english, object assemblyOrObject, int contextId) => english;
    public static LocalizeStringPair LocalizeCommandOptionName(string english, int contextId) => new LocalizeStringPair(english, english);
    public static LocalizeStringPair LocalizeCommandOptionName(string english, object assemblyOrObject, int contextId) => new LocalizeStringPair(english, english);
    public static LocalizeStringPair LocalizeCommandOptionValue(string english, int contextId) => new LocalizeStringPair(english, english);
    public static LocalizeStringPair LocalizeCommandOptionValue(string english, object assemblyOrObject, int contextId) => new LocalizeStringPair(english, english);
    public static string LocalizeCommandName(string english) => english;
    public static string LocalizeCommandName(string english, int contextId) => english;
    public static string LocalizeCommandName(string english, object assemblyOrObject, int contextId) => english;
  }
}
