// Stand-in helper (the host does this natively): clamped B-spline knot vectors and interpolation of
// sampled values at the Greville abscissae, in one direction (curves) or two (surfaces).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  internal static class BSplineFit
  {
    /// <summary>Clamped knots (the host's form: order + count - 2 values) over the domain, with the interior knots given as values in the domain.</summary>
    public static double[] ClampedKnots(int order, Interval domain, IEnumerable<double> interior)
    {
      var knots = new List<double>();
      for (int i = 0; i < order - 1; i++) knots.Add(domain.T0);
      foreach (var k in interior.Where(k => k > domain.T0 + RhinoMath.SqrtEpsilon && k < domain.T1 - RhinoMath.SqrtEpsilon).OrderBy(k => k)) knots.Add(k);
      for (int i = 0; i < order - 1; i++) knots.Add(domain.T1);
      return knots.ToArray();
    }

    /// <summary>The distinct interior knot values.</summary>
    public static IEnumerable<double> InteriorValues(double[] knots, int order)
    {
      var d = new Interval(knots[order - 2], knots[knots.Length - order + 1]);
      double last = double.NaN;
      foreach (var k in knots)
        if (k > d.T0 && k < d.T1 && k != last) { last = k; yield return k; }
    }

    public static int PointCount(double[] knots, int order) { return knots.Length - order + 2; }

    public static double[] Greville(double[] knots, int order)
    {
      int n = PointCount(knots, order), degree = order - 1;
      var g = new double[n];
      for (int i = 0; i < n; i++)
      {
        double sum = 0;
        for (int k = i; k < i + degree; k++) sum += knots[k];
        g[i] = sum / degree;
      }
      return g;
    }

    /// <summary>The values of all basis functions at t (Cox-de Boor), t clamped to the domain.</summary>
    public static double[] Basis(double[] knots, int order, double t)
    {
      int n = PointCount(knots, order), p = order - 1;
      var U = new double[n + order];
      U[0] = knots[0];
      Array.Copy(knots, 0, U, 1, knots.Length);
      U[U.Length - 1] = knots[knots.Length - 1];
      return Curve.Basis(U, p, n, Math.Max(U[p], Math.Min(U[n], t)));
    }

    /// <summary>Control values (rows of doubles) whose spline passes through the values at the Greville abscissae.</summary>
    public static double[][] Interpolate(double[] knots, int order, IList<double[]> values)
    {
      var g = Greville(knots, order);
      int n = g.Length, dim = values[0].Length;
      var a = new double[n, n];
      for (int i = 0; i < n; i++) { var b = Basis(knots, order, g[i]); for (int j = 0; j < n; j++) a[i, j] = b[j]; }
      var x = values.Select(v => (double[])v.Clone()).ToArray();
      // Gaussian elimination with partial pivoting
      for (int c = 0; c < n; c++)
      {
        int pivot = c;
        for (int r = c + 1; r < n; r++) if (Math.Abs(a[r, c]) > Math.Abs(a[pivot, c])) pivot = r;
        if (pivot != c)
        {
          for (int k = 0; k < n; k++) { var s = a[c, k]; a[c, k] = a[pivot, k]; a[pivot, k] = s; }
          var sx = x[c]; x[c] = x[pivot]; x[pivot] = sx;
        }
        double d = a[c, c];
        if (Math.Abs(d) < 1e-14) continue;
        for (int r = 0; r < n; r++)
        {
          if (r == c || a[r, c] == 0) continue;
          double f = a[r, c] / d;
          for (int k = c; k < n; k++) a[r, k] -= f * a[c, k];
          for (int k = 0; k < dim; k++) x[r][k] -= f * x[c][k];
        }
      }
      for (int r = 0; r < n; r++) { double d = a[r, r]; if (Math.Abs(d) >= 1e-14) for (int k = 0; k < dim; k++) x[r][k] /= d; }
      return x;
    }

    /// <summary>A curve through the function's points at the Greville abscissae of the knots.</summary>
    public static NurbsCurve FitCurve(Func<double, Point3d> f, int order, double[] knots)
    {
      var g = Greville(knots, order);
      var cv = Interpolate(knots, order, g.Select(t => { var p = f(t); return new[] { p.X, p.Y, p.Z }; }).ToList());
      var c = new NurbsCurve(3, false, order, g.Length);
      c.m_knots = (double[])knots.Clone();
      for (int i = 0; i < g.Length; i++) c.m_cv[i] = new Point4d(cv[i][0], cv[i][1], cv[i][2], 1);
      return c;
    }

    /// <summary>A surface through the function's (homogeneous) points on the grid of Greville abscissae.</summary>
    public static NurbsSurface FitSurface(Func<double, double, Point4d> f, int orderU, double[] knotsU, int orderV, double[] knotsV)
    {
      var gu = Greville(knotsU, orderU); var gv = Greville(knotsV, orderV);
      int nu = gu.Length, nv = gv.Length;
      var grid = new double[nu, nv][];
      for (int i = 0; i < nu; i++) for (int j = 0; j < nv; j++) { var p = f(gu[i], gv[j]); grid[i, j] = new[] { p.X, p.Y, p.Z, p.W }; }
      // along u for each v, then along v for each u
      for (int j = 0; j < nv; j++)
      {
        var column = Interpolate(knotsU, orderU, Enumerable.Range(0, nu).Select(i => grid[i, j]).ToList());
        for (int i = 0; i < nu; i++) grid[i, j] = column[i];
      }
      for (int i = 0; i < nu; i++)
      {
        var row = Interpolate(knotsV, orderV, Enumerable.Range(0, nv).Select(j => grid[i, j]).ToList());
        for (int j = 0; j < nv; j++) grid[i, j] = row[j];
      }
      var s = NurbsSurface.Create(3, false, orderU, orderV, nu, nv);
      s.m_knots_u = (double[])knotsU.Clone(); s.m_knots_v = (double[])knotsV.Clone();
      for (int i = 0; i < nu; i++) for (int j = 0; j < nv; j++) s.m_cv[i, j] = new Point4d(grid[i, j][0], grid[i, j][1], grid[i, j][2], grid[i, j][3]);
      return s;
    }

    /// <summary>A surface through the function's points, unweighted.</summary>
    public static NurbsSurface FitSurface(Func<double, double, Point3d> f, int orderU, double[] knotsU, int orderV, double[] knotsV)
    {
      return FitSurface((u, v) => new Point4d(f(u, v)), orderU, knotsU, orderV, knotsV);
    }
  }
}
