// Stand-in for the host's native point parser: reads a leading "x,y,z" (or "x,y") from a string.
using System.Globalization;
using Rhino.Geometry;

internal static partial class UnsafeNativeMethods
{
  /// <summary>
  /// Parses a point at the start of the string (after white space); returns the number of
  /// characters used, 0 when no point stands there.
  /// </summary>
  internal static int RHC_RhinoParsePoint2(string input, ref Point3d point)
  {
    if (string.IsNullOrEmpty(input)) return 0;
    int i = 0;
    while (i < input.Length && char.IsWhiteSpace(input[i])) i++;
    int end = i;
    while (end < input.Length && !char.IsWhiteSpace(input[end])) end++;
    var parts = input.Substring(i, end - i).Split(',');
    if (parts.Length < 2 || parts.Length > 3) return 0;
    var v = new double[3];
    for (int k = 0; k < parts.Length; k++)
      if (!double.TryParse(parts[k], NumberStyles.Float, CultureInfo.InvariantCulture, out v[k])) return 0;
    point = new Point3d(v[0], v[1], v[2]);
    return end;
  }
}
