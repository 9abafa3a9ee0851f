// Stand-in for the host's math constants and helpers.
using System;

namespace Rhino
{
  /// <summary>
  /// Constants, numeric checks, conversions and geometric and numerical helpers stand in for the
  /// host's math class here, all computed in managed code. Every Integrate overload ends in the
  /// adaptive Gauss-Kronrod Quadrature. Quadrature keeps splitting the segment with the largest
  /// error estimate until the summed error meets the tolerance, 2000 segments exist or a segment
  /// can no longer be halved. The curve and surface overloads multiply f by a speed or area factor,
  /// and the double integral nests one quadrature inside another. Minimize runs a bounded BFGS
  /// descent that uses Clamp to keep each trial point inside the box.
  /// </summary>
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
    /// <summary>
    /// The curvature vector of the curve where the plane through the point (with the given normal)
    /// cuts the surface, from the partial derivatives Su, Sv, Suu, Suv, Svv; false where the plane
    /// holds the surface normal's perpendicular or the surface has no normal.
    /// </summary>
    public static bool EvaluateSectionalCurvature(Geometry.Vector3d S10, Geometry.Vector3d S01, Geometry.Vector3d S20, Geometry.Vector3d S11, Geometry.Vector3d S02, Geometry.Vector3d planeNormal, out Geometry.Vector3d K)
    {
      K = Geometry.Vector3d.Unset;
      var n = Geometry.Vector3d.CrossProduct(S10, S01);
      if (!n.Unitize()) return false;
      var t = Geometry.Vector3d.CrossProduct(n, planeNormal);
      if (!t.Unitize()) return false;
      // the tangent t = a S10 + b S01
      double E = S10 * S10, F = S10 * S01, G = S01 * S01, det = E * G - F * F;
      if (Math.Abs(det) < 1e-300) return false;
      double p = t * S10, q = t * S01;
      double a = (p * G - q * F) / det, b = (q * E - p * F) / det;
      double kn = (S20 * (a * a) + S11 * (2 * a * b) + S02 * (b * b)) * n;
      var m = Geometry.Vector3d.CrossProduct(planeNormal, t);
      if (!m.Unitize()) return false;
      double cos = m * n;
      if (Math.Abs(cos) < 1e-12) return false;
      K = m * (kn / cos);
      return true;
    }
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
      /// <summary>
    /// Minimizes f over the box of bounds from the start point by a quasi-Newton (BFGS) descent kept
    /// inside the box, with a backtracking line search. f(context, x, grad) returns the value at x
    /// and writes the gradient (or any fixed positive multiple of it) into grad; NaN marks a point it
    /// cannot evaluate. Converged when the value falls to fLimit, when a step moves x by at most
    /// xWithin with the value changing by at most fWithin, or when the projected gradient is no
    /// longer than gradWithin.
    /// </summary>
    public static double Minimize(Func<object, double[], double[], double> f, object context, Geometry.Interval[] bounds, double[] start,
      double xWithin, double fWithin, double fLimit, double gradWithin, int maxIterations, out double[] solution, out bool converged)
    {
      int n = start.Length;
      var x = (double[])start.Clone();
      Clamp(x, bounds);
      var g = new double[n];
      double fx = f(context, x, g);
      converged = false;
      solution = x;
      if (double.IsNaN(fx)) return fx;
      var h = Identity(n);
      for (int it = 0; it < maxIterations; it++)
      {
        if (fx <= fLimit) { converged = true; break; }
        // Components pushing against an active bound are dropped from the gradient.
        var free = new bool[n];
        double glen = 0;
        for (int i = 0; i < n; i++)
        {
          free[i] = true;
          if (bounds != null && i < bounds.Length)
          {
            double lo = Math.Min(bounds[i].T0, bounds[i].T1), hi = Math.Max(bounds[i].T0, bounds[i].T1);
            if ((x[i] <= lo && g[i] > 0) || (x[i] >= hi && g[i] < 0)) free[i] = false;
          }
          if (free[i]) glen += g[i] * g[i];
        }
        glen = Math.Sqrt(glen);
        if (glen <= gradWithin) { converged = true; break; }
        var d = new double[n];
        double slope = 0;
        for (int i = 0; i < n; i++)
        {
          if (!free[i]) continue;
          for (int j = 0; j < n; j++) if (free[j]) d[i] -= h[i, j] * g[j];
          slope += d[i] * g[i];
        }
        if (!(slope < 0))
        {
          // Not a descent direction: start over from the plain gradient.
          h = Identity(n);
          slope = 0;
          for (int i = 0; i < n; i++) { d[i] = free[i] ? -g[i] : 0; slope += d[i] * g[i]; }
        }
        var xn = new double[n];
        var gn = new double[n];
        double fn = double.NaN, step = 1.0;
        bool moved = false;
        for (int k = 0; k < 60; k++)
        {
          for (int i = 0; i < n; i++) xn[i] = x[i] + step * d[i];
          Clamp(xn, bounds);
          fn = f(context, xn, gn);
          if (!double.IsNaN(fn) && fn <= fx + 1e-4 * step * slope) { moved = true; break; }
          step *= 0.5;
        }
        if (!moved) break;
        var sv = new double[n];
        var yv = new double[n];
        double dx = 0, sy = 0;
        for (int i = 0; i < n; i++) { sv[i] = xn[i] - x[i]; yv[i] = gn[i] - g[i]; dx = Math.Max(dx, Math.Abs(sv[i])); sy += sv[i] * yv[i]; }
        if (sy > 1e-300)
        {
          // BFGS update of the inverse Hessian estimate.
          var hy = new double[n];
          double yhy = 0;
          for (int i = 0; i < n; i++) { for (int j = 0; j < n; j++) hy[i] += h[i, j] * yv[j]; yhy += yv[i] * hy[i]; }
          for (int i = 0; i < n; i++)
            for (int j = 0; j < n; j++)
              h[i, j] += ((sy + yhy) * sv[i] * sv[j]) / (sy * sy) - (hy[i] * sv[j] + sv[i] * hy[j]) / sy;
        }
        double df = Math.Abs(fx - fn);
        Array.Copy(xn, x, n); Array.Copy(gn, g, n); fx = fn;
        if (xWithin > 0 && dx <= xWithin && df <= fWithin) { converged = true; break; }
      }
      if (!converged && fx <= fLimit) converged = true;
      solution = x;
      return fx;
    }
    static double[,] Identity(int n)
    {
      var m = new double[n, n];
      for (int i = 0; i < n; i++) m[i, i] = 1;
      return m;
    }
    static void Clamp(double[] x, Geometry.Interval[] bounds)
    {
      if (bounds == null) return;
      for (int i = 0; i < x.Length && i < bounds.Length; i++)
      {
        double lo = Math.Min(bounds[i].T0, bounds[i].T1), hi = Math.Max(bounds[i].T0, bounds[i].T1);
        x[i] = Math.Max(lo, Math.Min(hi, x[i]));
      }
    }

    /// <summary>
    /// The unit surface normal from the first and second partial derivatives. Where the first
    /// partials are parallel (a singular point), the limit normal is taken from the second
    /// derivatives along limitDirection (1 or 3: along s; 2 or 4: along t; 0: either).
    /// </summary>
    public static bool EvaluateNormal(int limitDirection, Geometry.Vector3d ds, Geometry.Vector3d dt, Geometry.Vector3d dss, Geometry.Vector3d dst, Geometry.Vector3d dtt, out Geometry.Vector3d n)
    {
      n = Geometry.Vector3d.CrossProduct(ds, dt);
      if (n.Unitize()) return true;
      var a = Geometry.Vector3d.CrossProduct(dss, dt) + Geometry.Vector3d.CrossProduct(ds, dst);
      var b = Geometry.Vector3d.CrossProduct(dst, dt) + Geometry.Vector3d.CrossProduct(ds, dtt);
      switch (limitDirection)
      {
        case 1: case 3: n = a; break;
        case 2: case 4: n = b; break;
        default: n = a.Length >= b.Length ? a : b; break;
      }
      return n.Unitize();
    }

    /// <summary>The partial derivatives of the unit surface normal N = (Ds x Dt) / |Ds x Dt| along s and t.</summary>
    public static bool EvaluateNormalPartials(Geometry.Vector3d ds, Geometry.Vector3d dt, Geometry.Vector3d dss, Geometry.Vector3d dst, Geometry.Vector3d dtt, out Geometry.Vector3d ns, out Geometry.Vector3d nt)
    {
      var m = Geometry.Vector3d.CrossProduct(ds, dt);
      double len = m.Length;
      if (!(len > 0))
      {
        ns = Geometry.Vector3d.Zero; nt = Geometry.Vector3d.Zero;
        return false;
      }
      var n = m / len;
      var ms = Geometry.Vector3d.CrossProduct(dss, dt) + Geometry.Vector3d.CrossProduct(ds, dst);
      var mt = Geometry.Vector3d.CrossProduct(dst, dt) + Geometry.Vector3d.CrossProduct(ds, dtt);
      ns = (ms - (n * ms) * n) / len;
      nt = (mt - (n * mt) * n) / len;
      return true;
    }
  }
}
