// Stand-in for the host's converter between setting values and the text they are stored as (invariant culture).
using System.Globalization;

namespace Rhino
{
  public static class PersistentSettingsConverter
  {
    public static bool TryParseDouble(string s, out double value)
    {
      return double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out value);
    }

    public static string ToString(double value)
    {
      return value.ToString("R", CultureInfo.InvariantCulture);
    }
  }
}
