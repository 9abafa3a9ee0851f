// Stand-in helper for the host's rebuild of a curve onto a template: a least-squares fit of the source with the
// template's degree, knots and control point count, keeping the source's ends.
using System;
using System.Linq;

namespace Rhino.Geometry
{
  internal static class CurveTemplateFit
  {
    internal static NurbsCurve Rebuild(Curve source, Curve template, bool flipSource, bool preserveEndTangents, bool subdFriendly, ref Line maxDeviation)
    {
      var t = template?.ToNurbsCurve();
      if (source == null || t == null || !source.IsValid || !t.IsValid) return null;
      var src = (Curve)source.Duplicate();
      if (flipSource && !src.Reverse()) return null;
      int n = t.m_cv.Length;
      // SubD-friendly: cubic with uniform knots and the template's point count.
      var fit = subdFriendly ? new NurbsCurve(3, false, 4, Math.Max(4, n)) : new NurbsCurve(3, false, t.m_order, n);
      if (!subdFriendly) fit.m_knots = (double[])t.m_knots.Clone();
      n = fit.m_cv.Length;
      var dom = fit.Domain;

      // Samples of the source at equal arc lengths, matched to equal steps of the template's domain.
      int m = Math.Max(4 * n, 64);
      var u = new double[m]; var p = new Point3d[m];
      for (int k = 0; k < m; k++)
      {
        double s = k / (m - 1.0);
        u[k] = dom.ParameterAt(s);
        p[k] = src.NormalizedLengthParameter(s, out double ts) ? src.PointAt(ts) : src.PointAt(src.Domain.ParameterAt(s));
      }
      // The basis functions at the samples, read from the curve with one unit control point at a time.
      var basis = new double[m, n];
      var unit = new NurbsCurve(fit);
      for (int j = 0; j < n; j++)
      {
        for (int i = 0; i < n; i++) unit.m_cv[i] = new Point4d(i == j ? 1 : 0, 0, 0, 1);
        for (int k = 0; k < m; k++) basis[k, j] = unit.Evaluate(u[k]).X;
      }

      // Ends fixed at the source's ends; the inner control points by least squares.
      Point3d start = src.PointAtStart, end = src.PointAtEnd;
      int inner = n - 2;
      var cv = new Point3d[n];
      cv[0] = start; cv[n - 1] = end;
      if (inner > 0)
      {
        var a = new double[inner, inner];
        var rhs = new double[inner, 3];
        for (int k = 0; k < m; k++)
        {
          var r = p[k] - new Vector3d(start) * basis[k, 0] - new Vector3d(end) * basis[k, n - 1];
          for (int i = 0; i < inner; i++)
          {
            double bi = basis[k, i + 1];
            if (bi == 0) continue;
            for (int j = 0; j < inner; j++) a[i, j] += bi * basis[k, j + 1];
            rhs[i, 0] += bi * r.X; rhs[i, 1] += bi * r.Y; rhs[i, 2] += bi * r.Z;
          }
        }
        if (!Solve(a, rhs)) return null;
        for (int i = 0; i < inner; i++) cv[i + 1] = new Point3d(rhs[i, 0], rhs[i, 1], rhs[i, 2]);
        if (preserveEndTangents && n >= 4)
        {
          // The second and the next to last points are moved onto the source's end tangents.
          var t0 = src.TangentAtStart; var t1 = src.TangentAtEnd;
          cv[1] = start + t0 * Math.Max(0, (cv[1] - start) * t0);
          cv[n - 2] = end - t1 * Math.Max(0, (end - cv[n - 2]) * t1);
        }
      }
      for (int i = 0; i < n; i++) fit.m_cv[i] = new Point4d(cv[i].X, cv[i].Y, cv[i].Z, 1);

      // The largest distance from the source samples to the rebuilt curve.
      double worst = -1;
      foreach (var q in p)
        if (fit.ClosestPoint(q, out double tc))
        {
          var c = fit.PointAt(tc);
          if (c.DistanceTo(q) > worst) { worst = c.DistanceTo(q); maxDeviation = new Line(q, c); }
        }
      return fit;
    }

    /// <summary>Solves a x = b in place (b becomes x) by Gaussian elimination with partial pivoting.</summary>
    static bool Solve(double[,] a, double[,] b)
    {
      int n = a.GetLength(0), cols = b.GetLength(1);
      for (int c = 0; c < n; c++)
      {
        int piv = c;
        for (int r = c + 1; r < n; r++) if (Math.Abs(a[r, c]) > Math.Abs(a[piv, c])) piv = r;
        if (Math.Abs(a[piv, c]) < 1e-14) return false;
        if (piv != c)
        {
          for (int k = 0; k < n; k++) { var x = a[c, k]; a[c, k] = a[piv, k]; a[piv, k] = x; }
          for (int k = 0; k < cols; k++) { var x = b[c, k]; b[c, k] = b[piv, k]; b[piv, k] = x; }
        }
        for (int r = 0; r < n; r++)
        {
          if (r == c) continue;
          double f = a[r, c] / a[c, c];
          if (f == 0) continue;
          for (int k = c; k < n; k++) a[r, k] -= f * a[c, k];
          for (int k = 0; k < cols; k++) b[r, k] -= f * b[c, k];
        }
      }
      for (int r = 0; r < n; r++) for (int k = 0; k < cols; k++) b[r, k] /= a[r, r];
      return true;
    }
  }
}
