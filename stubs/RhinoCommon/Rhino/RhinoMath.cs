// Stand-in for the host's math constants and helpers.
using System;

namespace Rhino
{
  public static class RhinoMath
  {
    public const double UnsetValue = -1.23432101234321e+308;
    public const float UnsetSingle = -1.234321e+38f;
    public const int UnsetIntIndex = -2147483647;
    public const double ZeroTolerance = 2.3283064365386963e-10;
    public const double SqrtEpsilon = 1.490116119385000000e-8;
    public const double Epsilon = 2.2204460492503131e-16;
    public const double DefaultAngleTolerance = Math.PI / 180.0;
    public const double DefaultDistanceToleranceMillimeters = 0.01;

    public static bool IsValidDouble(double x) { return x != UnsetValue && !double.IsInfinity(x) && !double.IsNaN(x) && x > -1.0e308 && x < 1.0e308; }
    public static bool IsValidSingle(float x) { return x != UnsetSingle && !float.IsInfinity(x) && !float.IsNaN(x); }
    public static double ToRadians(double degrees) { return degrees * Math.PI / 180.0; }
    public static double ToDegrees(double radians) { return radians * 180.0 / Math.PI; }
    public static bool EpsilonEquals(double x, double y, double epsilon)
    {
      if (double.IsNaN(x) || double.IsNaN(y)) return false;
      if (double.IsPositiveInfinity(x)) return double.IsPositiveInfinity(y);
      if (double.IsNegativeInfinity(x)) return double.IsNegativeInfinity(y);
      return Math.Abs(x - y) < epsilon;
    }
    /// <summary>Continues a CRC-32 checksum over the bytes.</summary>
    public static uint CRC32(uint currentRemainder, byte[] buffer)
    {
      uint crc = ~currentRemainder;
      if (buffer != null)
        foreach (var b in buffer)
        {
          crc ^= b;
          for (int k = 0; k < 8; k++) crc = (crc & 1) != 0 ? (crc >> 1) ^ 0xEDB88320u : crc >> 1;
        }
      return ~crc;
    }
    public static uint CRC32(uint currentRemainder, double value) { return CRC32(currentRemainder, BitConverter.GetBytes(value)); }
    public static uint CRC32(uint currentRemainder, int value) { return CRC32(currentRemainder, BitConverter.GetBytes(value)); }

    public static double Clamp(double value, double bound1, double bound2)
    {
      double min = Math.Min(bound1, bound2), max = Math.Max(bound1, bound2);
      return value < min ? min : value > max ? max : value;
    }
    public static int Clamp(int value, int bound1, int bound2)
    {
      int min = Math.Min(bound1, bound2), max = Math.Max(bound1, bound2);
      return value < min ? min : value > max ? max : value;
    }
    public static double Wrap(double value, double bound1, double bound2)
    {
      double min = Math.Min(bound1, bound2), max = Math.Max(bound1, bound2);
      double range = max - min;
      if (range <= 0) return min;
      double r = (value - min) % range;
      if (r < 0) r += range;
      return min + r;
    }

    public static double MetersPerUnit(UnitSystem units) { return UnitSystemHelper.MetersPerUnit(units); }
    public const double TwoPI = 2.0 * Math.PI;
    /// <summary>Scale from one unit system to another.</summary>
    public static double UnitScale(UnitSystem from, UnitSystem to)
    {
      double a = UnitSystemHelper.MetersPerUnit(from), b = UnitSystemHelper.MetersPerUnit(to);
      if (a <= 0 || b <= 0) return 1.0;
      return a / b;
    }

    public static bool TryParseNumber(string expression, out double result)
    {
      return double.TryParse(expression, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, out result);
    }
  }
}
