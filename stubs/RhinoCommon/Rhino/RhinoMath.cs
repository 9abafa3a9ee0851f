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
    public const double Pi = Math.PI;
    public const double HalfPI = 0.5 * Math.PI;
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

    /// <summary>Integral of f over the limits by adaptive Gauss-Kronrod (7-15) quadrature; NaN when cancelled.</summary>
    public static double Integrate(Func<object, int, double, double> f, object context, Geometry.Interval limits, double relativeTolerance, double absoluteTolerance, out double errorBound)
    {
      return Integrate(f, context, limits, relativeTolerance, absoluteTolerance, System.Threading.CancellationToken.None, out errorBound);
    }
    public static double Integrate(Func<object, int, double, double> f, object context, Geometry.Interval limits, double relativeTolerance, double absoluteTolerance, System.Threading.CancellationToken cancel, out double errorBound)
    {
      try { return Quadrature(t => { cancel.ThrowIfCancellationRequested(); return f(context, 0, t); }, limits.T0, limits.T1, relativeTolerance, absoluteTolerance, out errorBound); }
      catch (OperationCanceledException) { errorBound = double.NaN; return double.NaN; }
    }
    /// <summary>Integral of f times the speed of the curve over its domain (f = 1 gives the length).</summary>
    public static double Integrate(Func<object, int, double, double> f, object context, Geometry.Curve curve, double relativeTolerance, double absoluteTolerance, out double errorBound)
    {
      return Integrate(f, context, curve, relativeTolerance, absoluteTolerance, System.Threading.CancellationToken.None, out errorBound);
    }
    public static double Integrate(Func<object, int, double, double> f, object context, Geometry.Curve curve, double relativeTolerance, double absoluteTolerance, System.Threading.CancellationToken cancel, out double errorBound)
    {
      var dom = curve.Domain;
      Func<object, int, double, double> g = (c, side, t) =>
      {
        double v = f(c, side, t);
        double h = Math.Min(Math.Abs(dom.Length) * 1e-5, Math.Min(t - dom.Min, dom.Max - t));
        if (h <= 0) h = Math.Abs(dom.Length) * 1e-7;
        return v * curve.PointAt(t - h).DistanceTo(curve.PointAt(t + h)) / (2 * h);
      };
      return Integrate(g, context, dom, relativeTolerance, absoluteTolerance, cancel, out errorBound);
    }
    /// <summary>Double integral of f over limits1 x limits2, as an integral over s of the integrals over t.</summary>
    public static double Integrate(Func<object, int, double, double, double> f, object context, Geometry.Interval limits1, Geometry.Interval limits2, double relativeTolerance, double absoluteTolerance, out double errorBound)
    {
      return Integrate(f, context, limits1, limits2, relativeTolerance, absoluteTolerance, System.Threading.CancellationToken.None, out errorBound);
    }
    public static double Integrate(Func<object, int, double, double, double> f, object context, Geometry.Interval limits1, Geometry.Interval limits2, double relativeTolerance, double absoluteTolerance, System.Threading.CancellationToken cancel, out double errorBound)
    {
      double inner = 0, innerAbs = absoluteTolerance / Math.Max(Math.Abs(limits1.Length), 1e-300);
      try
      {
        Func<double, double> across = s =>
        {
          double v = Quadrature(t => { cancel.ThrowIfCancellationRequested(); return f(context, 0, s, t); }, limits2.T0, limits2.T1, relativeTolerance, innerAbs, out double e);
          inner = Math.Max(inner, e);
          return v;
        };
        double r = Quadrature(across, limits1.T0, limits1.T1, relativeTolerance, absoluteTolerance, out errorBound);
        errorBound += inner * Math.Abs(limits1.Length);
        return r;
      }
      catch (OperationCanceledException) { errorBound = double.NaN; return double.NaN; }
    }
    /// <summary>Integral of f times the area element of the surface over its domain (f = 1 gives the area).</summary>
    public static double Integrate(Func<object, int, double, double, double> f, object context, Geometry.Surface surface, double relativeTolerance, double absoluteTolerance, out double errorBound)
    {
      return Integrate(f, context, surface, relativeTolerance, absoluteTolerance, System.Threading.CancellationToken.None, out errorBound);
    }
    public static double Integrate(Func<object, int, double, double, double> f, object context, Geometry.Surface surface, double relativeTolerance, double absoluteTolerance, System.Threading.CancellationToken cancel, out double errorBound)
    {
      Func<object, int, double, double, double> g = (c, side, u, v) =>
      {
        double w = f(c, side, u, v);
        surface.Evaluate(u, v, 1, out _, out Geometry.Vector3d[] d);
        return w * Geometry.Vector3d.CrossProduct(d[0], d[1]).Length;
      };
      return Integrate(g, context, surface.Domain(0), surface.Domain(1), relativeTolerance, absoluteTolerance, cancel, out errorBound);
    }

    static readonly double[] s_kronrodNodes = { 0.991455371120812639, 0.949107912342758525, 0.864864423359769073, 0.741531185599394440, 0.586087235467691130, 0.405845151377397167, 0.207784955007898468, 0.0 };
    static readonly double[] s_kronrodWeights = { 0.022935322010529225, 0.063092092629978553, 0.104790010322250184, 0.140653259715525919, 0.169004726639267903, 0.190350578064785410, 0.204432940075298892, 0.209482141084727828 };
    static readonly double[] s_gaussWeights = { 0.129484966168869693, 0.279705391489276668, 0.381830050505118945, 0.417959183673469388 };
    static double KronrodSegment(Func<double, double> f, double a, double b, out double error)
    {
      double c = 0.5 * (a + b), h = 0.5 * (b - a), fc = f(c);
      double k = fc * s_kronrodWeights[7], g = fc * s_gaussWeights[3];
      for (int i = 0; i < 7; i++)
      {
        double sum = f(c - h * s_kronrodNodes[i]) + f(c + h * s_kronrodNodes[i]);
        k += s_kronrodWeights[i] * sum;
        if (i % 2 == 1) g += s_gaussWeights[i / 2] * sum;
      }
      error = Math.Abs((k - g) * h);
      return k * h;
    }
    static double Quadrature(Func<double, double> f, double a, double b, double relativeTolerance, double absoluteTolerance, out double errorBound)
    {
      var segments = new System.Collections.Generic.List<double[]>();
      double value = KronrodSegment(f, a, b, out double err);
      segments.Add(new[] { a, b, value, err });
      double total = value, error = err;
      while (error > Math.Max(absoluteTolerance, relativeTolerance * Math.Abs(total)) && segments.Count < 2000)
      {
        int worst = 0;
        for (int i = 1; i < segments.Count; i++) if (segments[i][3] > segments[worst][3]) worst = i;
        var s = segments[worst];
        double m = 0.5 * (s[0] + s[1]);
        if (m <= s[0] || m >= s[1]) break;
        double v1 = KronrodSegment(f, s[0], m, out double e1), v2 = KronrodSegment(f, m, s[1], out double e2);
        total += v1 + v2 - s[2]; error += e1 + e2 - s[3];
        segments[worst] = new[] { s[0], m, v1, e1 };
        segments.Add(new[] { m, s[1], v2, e2 });
      }
      errorBound = error;
      return total;
    }
  }
}
