// Stand-in for the host's number parser: reads a leading number (sign, digits, decimal point, exponent,
// optional degree sign) and reports how many characters it used.
using System;
using System.Globalization;

namespace Rhino.Input
{
  public static class StringParser
  {
    /// <summary>
    /// Reads only one plain number and ignores the addition setting, unlike the host's parser,
    /// which can evaluate arithmetic expressions.
    /// </summary>
    public static int ParseNumber(string expression, int maxCount, StringParserSettings settingsIn, ref StringParserSettings settingsOut, out double answer)
    {
      settingsOut = settingsIn ?? StringParserSettings.DefaultParseSettings;
      answer = RhinoMath.UnsetValue;
      if (string.IsNullOrEmpty(expression)) return 0;
      int end = Math.Min(expression.Length, maxCount < 0 ? expression.Length : maxCount);
      int i = 0;
      if (settingsOut.ParseLeadingWhiteSpace) while (i < end && char.IsWhiteSpace(expression[i])) i++;
      int start = i;
      if (i < end && (expression[i] == '+' || expression[i] == '-')) i++;
      int digits = 0;
      while (i < end && char.IsDigit(expression[i])) { i++; digits++; }
      if (i < end && expression[i] == '.') { i++; while (i < end && char.IsDigit(expression[i])) { i++; digits++; } }
      if (digits == 0) return 0;
      if (settingsOut.ParseScientificENotation && i < end && (expression[i] == 'e' || expression[i] == 'E'))
      {
        int j = i + 1;
        if (j < end && (expression[j] == '+' || expression[j] == '-')) j++;
        int k = j;
        while (k < end && char.IsDigit(expression[k])) k++;
        if (k > j) i = k;
      }
      if (!double.TryParse(expression.Substring(start, i - start), NumberStyles.Float, CultureInfo.InvariantCulture, out answer)) return 0;
      if (settingsOut.ParseDegrees && i < end && expression[i] == '\u00B0') i++;
      return i;
    }
  }
}
