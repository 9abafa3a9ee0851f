// Stand-in helper for the host's catenary curves: the hanging-chain curve y = a cosh((x - x0) / a) + c
// between two points, in the plane spanned by the horizontal part of the chord and the vertical.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  internal static class CatenarySolver
  {
    static double Asinh(double x) { return Math.Log(x + Math.Sqrt(x * x + 1)); }
    static double Acosh(double x) { return Math.Log(x + Math.Sqrt(x * x - 1)); }

    /// <summary>The plane at start with x along the horizontal part of the chord and y against the vertical (sag) direction; X and Y are the end in it.</summary>
    static bool Frame(Point3d start, Point3d end, Vector3d vertical, out Plane plane, out double X, out double Y)
    {
      plane = Plane.Unset; X = Y = 0;
      var up = -vertical;
      if (!start.IsValid || !end.IsValid || !up.Unitize()) return false;
      var chord = end - start;
      Y = chord * up;
      var horizontal = chord - Y * up;
      X = horizontal.Length;
      if (X <= RhinoMath.ZeroTolerance * Math.Max(1.0, chord.Length)) return false;
      plane = new Plane(start, horizontal, up);
      return true;
    }

    /// <summary>The x of the vertex of the catenary of parameter a through (0,0) and (X,Y).</summary>
    static double VertexX(double a, double X, double Y)
    {
      double s = Math.Sinh(X / (2 * a));
      return X / 2 - a * Asinh(Y / (2 * a * s));
    }
    static double HeightAt(double a, double x0, double x) { return a * (Math.Cosh((x - x0) / a) - Math.Cosh(x0 / a)); }

    /// <summary>Root of f between lo and hi on a log scale, looking for a sign change first; NaN when there is none.</summary>
    static double Solve(Func<double, double> f, double lo, double hi)
    {
      const int steps = 200;
      double prevA = lo, prevF = f(lo);
      for (int i = 1; i <= steps; i++)
      {
        double a = lo * Math.Pow(hi / lo, i / (double)steps), fa = f(a);
        if (double.IsNaN(fa) || double.IsNaN(prevF) || Math.Sign(fa) == Math.Sign(prevF)) { prevA = a; prevF = fa; continue; }
        double x0 = prevA, x1 = a, f0 = prevF;
        for (int k = 0; k < 200 && x1 - x0 > 1e-15 * x1; k++)
        {
          double m = 0.5 * (x0 + x1), fm = f(m);
          if (Math.Sign(fm) == Math.Sign(f0)) { x0 = m; f0 = fm; } else x1 = m;
        }
        return 0.5 * (x0 + x1);
      }
      return double.NaN;
    }
    static double MinParameter(double X) { return X / 1400.0; }
    static double MaxParameter(double X) { return X * 1e7; }

    internal static NurbsCurve FromParameter(Point3d start, Point3d end, Vector3d vertical, double parameter, bool useEqualLengths, int count, out Point3d apex, out double length, out double maxDeflection)
    {
      apex = Point3d.Unset; length = maxDeflection = 0;
      if (!Frame(start, end, vertical, out var plane, out double X, out double Y) || !(parameter >= MinParameter(X))) return null;
      return Build(start, end, plane, X, Y, parameter, useEqualLengths, count, out apex, out length, out maxDeflection);
    }

    internal static NurbsCurve FromLength(Point3d start, Point3d end, Vector3d vertical, double curveLength, bool useEqualLengths, int count, out Point3d apex, out double parameter, out double maxDeflection)
    {
      apex = Point3d.Unset; parameter = maxDeflection = 0;
      if (!Frame(start, end, vertical, out var plane, out double X, out double Y)) return null;
      if (!(curveLength > Math.Sqrt(X * X + Y * Y))) return null;
      // The horizontal span of a catenary of parameter a and length L: 2a sinh(X / 2a) = sqrt(L² - Y²).
      double target = Math.Sqrt(curveLength * curveLength - Y * Y);
      parameter = Solve(a => 2 * a * Math.Sinh(X / (2 * a)) - target, MinParameter(X), MaxParameter(X));
      if (double.IsNaN(parameter)) return null;
      return Build(start, end, plane, X, Y, parameter, useEqualLengths, count, out apex, out _, out maxDeflection);
    }

    internal static NurbsCurve ThroughPoint(Point3d start, Point3d end, Vector3d vertical, Point3d point, bool useEqualLengths, int count, out Point3d apex, out double parameter, out double length, out double maxDeflection)
    {
      apex = Point3d.Unset; parameter = length = maxDeflection = 0;
      if (!Frame(start, end, vertical, out var plane, out double X, out double Y) || !point.IsValid) return null;
      plane.ClosestParameter(point, out double qx, out double qy);
      parameter = Solve(a => HeightAt(a, VertexX(a, X, Y), qx) - qy, MinParameter(X), MaxParameter(X));
      if (double.IsNaN(parameter)) return null;
      return Build(start, end, plane, X, Y, parameter, useEqualLengths, count, out apex, out length, out maxDeflection);
    }

    /// <summary>The catenary whose vertex lies at the height of the apex point, between the ends.</summary>
    internal static NurbsCurve FromApex(Point3d start, Point3d end, Vector3d vertical, Point3d apexPoint, bool useEqualLengths, int count, out Point3d apex, out double parameter, out double length, out double maxDeflection)
    {
      apex = Point3d.Unset; parameter = length = maxDeflection = 0;
      if (!Frame(start, end, vertical, out var plane, out double X, out double Y) || !apexPoint.IsValid) return null;
      plane.ClosestParameter(apexPoint, out _, out double vy);
      if (!(vy < Math.Min(0, Y))) return null;
      parameter = Solve(a => a * (Acosh(1 - vy / a) + Acosh(1 + (Y - vy) / a)) - X, MinParameter(X), MaxParameter(X));
      if (double.IsNaN(parameter)) return null;
      return Build(start, end, plane, X, Y, parameter, useEqualLengths, count, out apex, out length, out maxDeflection);
    }

    static NurbsCurve Build(Point3d start, Point3d end, Plane plane, double X, double Y, double a, bool useEqualLengths, int count, out Point3d apex, out double length, out double maxDeflection)
    {
      double x0 = VertexX(a, X, Y);
      length = a * (Math.Sinh((X - x0) / a) + Math.Sinh(x0 / a));
      apex = plane.PointAt(x0, a * (1 - Math.Cosh(x0 / a)));
      // The deflection from the chord is largest where the tangent is parallel to it.
      double xs = x0 + a * Asinh(Y / X);
      maxDeflection = xs > 0 && xs < X ? new Line(start, end).DistanceTo(plane.PointAt(xs, HeightAt(a, x0, xs)), false) : 0.0;
      int n = Math.Max(2, count);
      var points = new List<Point3d>(n + 1);
      for (int i = 0; i <= n; i++)
      {
        double x;
        if (i == 0) x = 0;
        else if (i == n) x = X;
        // Arc length from the start: s(x) = a (sinh((x - x0) / a) + sinh(x0 / a)).
        else if (useEqualLengths) x = x0 + a * Asinh(length * i / n / a - Math.Sinh(x0 / a));
        else x = X * i / n;
        points.Add(i == 0 ? start : i == n ? end : plane.PointAt(x, HeightAt(a, x0, x)));
      }
      return Curve.CreateInterpolatedCurve(points, 3) as NurbsCurve;
    }
  }
}
