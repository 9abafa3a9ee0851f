/*
 * Orders strings so that embedded numbers compare by numeric value, putting "a2" before "a10".
 * Compare walks both strings with separate indices; when both sit on a digit, dot or sign,
 * ReadDouble parses a number from each and moves that index past it by ref, otherwise single
 * characters compare by ordinal char value. Signs, decimals and exponents count, so "-3" sorts
 * before "2".
 */
using System;
using System.Collections.Generic;
using System.Globalization;

namespace Grasshopper.Special
{
  class NaturalStringComparer : IComparer<string>
  {
    public int Compare(string x, string y)
    {
      if (object.ReferenceEquals(x, y)) return 0;
      if (x == null) return -1;
      if (y == null) return 1;

      int i = 0, j = 0;

      while (i < x.Length && j < y.Length)
      {
        char cx = x[i];
        char cy = y[j];

        bool xIsNumberStart = char.IsDigit(cx) || cx == '.' || cx == '-' || cx == '+';
        bool yIsNumberStart = char.IsDigit(cy) || cy == '.' || cy == '-' || cy == '+';

        if (xIsNumberStart && yIsNumberStart)
        {
          // parse numeric segments
          double numX = ReadDouble(x, ref i);
          double numY = ReadDouble(y, ref j);

          int cmp = numX.CompareTo(numY);
          if (cmp != 0)
            return cmp;
        }
        else
        {
          int cmp = cx.CompareTo(cy);
          if (cmp != 0)
            return cmp;

          i++;
          j++;
        }
      }

      // Reached when either string runs out with no difference found, so the shorter sorts first;
      // "1x" and "1.0x" match numerically and on 'x', then 2 < 4 puts "1x" first.
      return x.Length.CompareTo(y.Length);
    }

    private static double ReadDouble(string s, ref int index)
    {
      int start = index;

      // Consume digits, decimal point, +, -, and exponent notation
      bool seenDigit = false, seenDot = false, seenExp = false;
      while (index < s.Length)
      {
        char c = s[index];
        if (char.IsDigit(c))
          seenDigit = true;
        else if ((c == '-' || c == '+') && index == start)
        {
        }
        else if (c == '.' && !seenDot && !seenExp)
          seenDot = true;
        else if ((c == 'e' || c == 'E') && seenDigit && !seenExp)
        {
          // An 'e' joins the number only when an optional sign and a digit follow it, so "2e5"
          // reads as 200000 but "2ex" stops at 2 and leaves the 'e' for character comparison.
          int k = index + 1;
          if (k < s.Length && (s[k] == '-' || s[k] == '+'))
            k++;
          if (k >= s.Length || !char.IsDigit(s[k]))
            break;
          seenExp = true;
          index = k;
          continue;
        }
        else
          break;

        index++;
      }

      // An unparsable run such as "-" or "." counts as 0 but is still consumed.
      if (!double.TryParse(
            s.Substring(start, index - start),
            NumberStyles.Float,
            CultureInfo.InvariantCulture,
            out double value))
      {
        // fallback if something odd like "E" or "-" alone appears
        return 0;
      }

      return value;
    }
  }
}
