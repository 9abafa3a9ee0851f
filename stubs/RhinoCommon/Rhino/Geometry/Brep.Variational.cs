// Stand-in for the host's variational patch engine (Patch, FillSrf): the boundary loop is filled by a
// bilinearly blended (Coons) grid whose faces make the brep; continuity beyond G0 is not evaluated.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    public class CurveConstraint
    {
      public CurveConstraint(Curve curve) : this(curve, Continuity.None) { }
      public CurveConstraint(Curve curve, Continuity continuity) { Curve = curve; Continuity = continuity; }
      public Curve Curve { get; }
      public Continuity Continuity { get; }
    }

    public class PointConstraint
    {
      public PointConstraint(Point3d point) { Point = point; }
      public Point3d Point { get; }
    }

    public class VariationalPatchSettings
    {
      public double Tolerance { get; set; } = 0.001;
      public double InternalTolerance { get; set; } = 0.01;
      public double AngleToleranceRadians { get; set; } = Math.PI / 180.0;
      public double CurvatureRelativeTolerance { get; set; } = 0.05;
      public double CurvatureZeroTolerance { get; set; } = 0.001;
      public double Bending { get; set; } = 1.0;
      public double Stretching { get; set; }
      public double RocBending { get; set; }
      public int DegreeU { get; set; } = 3;
      public int DegreeV { get; set; } = 3;
      public int SpanCountU { get; set; } = 10;
      public int SpanCountV { get; set; } = 10;
      public int MaxRefinements { get; set; }
      public RhinoVariationalDomain Domain { get; set; } = RhinoVariationalDomain.Untrimmed;
      public double UVRotation { get; set; }
      public Surface InitialSurface { get; set; }
      public bool PreserveEdges { get; set; }
    }

    public class VariationalPatchResult
    {
      public string Warning { get; internal set; } = string.Empty;
      public string Error { get; internal set; } = string.Empty;
      /// <summary>Whether the internal constraints are met; null when there are none.</summary>
      public bool? G0Int { get; internal set; }
      public bool? G0 { get; internal set; }
      /// <summary>Tangency and curvature along the boundary are not evaluated by the stand-in engine: null.</summary>
      public bool? G1 { get; internal set; }
      public bool? G2 { get; internal set; }
    }

    /// <summary>Pairs each boundary curve with its continuity; internal curves get none.</summary>
    public static bool CreateVariationalCurveConstraints(IEnumerable<Curve> curves, IEnumerable<Continuity> continuities, IEnumerable<Curve> internalCurves,
      double tolerance, double angleToleranceRadians, out IList<CurveConstraint> constraints, out IList<CurveConstraint> internalConstraints, out string error)
    {
      constraints = new List<CurveConstraint>();
      internalConstraints = new List<CurveConstraint>();
      error = string.Empty;
      var cs = (curves ?? Enumerable.Empty<Curve>()).ToList();
      var ks = (continuities ?? Enumerable.Empty<Continuity>()).ToList();
      if (cs.Count != ks.Count || cs.Any(c => c == null))
      {
        error = "Each boundary curve needs a continuity.";
        return false;
      }
      for (int i = 0; i < cs.Count; i++) constraints.Add(new CurveConstraint(cs[i], ks[i]));
      foreach (var c in internalCurves ?? Enumerable.Empty<Curve>())
        if (c != null) internalConstraints.Add(new CurveConstraint(c));
      return true;
    }

    /// <summary>Reports curve ends that meet no other curve end as G0 warnings.</summary>
    public static bool CheckVariationalCurveConstraints(IList<CurveConstraint> constraints, double tolerance, double angleToleranceRadians, double curvatureTolerance,
      double curvatureZeroTolerance, bool untrimmed, out IList<TextDot> g0Warnings, out IList<TextDot> g1Warnings, out IList<TextDot> g2Warnings)
    {
      g0Warnings = new List<TextDot>(); g1Warnings = new List<TextDot>(); g2Warnings = new List<TextDot>();
      if (constraints == null) return false;
      var ends = new List<Point3d>();
      foreach (var c in constraints.Where(c => c.Curve != null && !c.Curve.IsClosed)) { ends.Add(c.Curve.PointAtStart); ends.Add(c.Curve.PointAtEnd); }
      for (int i = 0; i < ends.Count; i++)
      {
        bool met = false;
        for (int j = 0; j < ends.Count && !met; j++)
          if (j != i && j != (i ^ 1) && ends[i].DistanceTo(ends[j]) <= tolerance) met = true;
        if (!met) g0Warnings.Add(new TextDot("G0", ends[i]));
      }
      return true;
    }

    /// <summary>A boundary of four curves can be matched side by side to the surface's edges.</summary>
    public static bool SupportsMatchedParameterization(IList<CurveConstraint> constraints, double tolerance)
    {
      return constraints != null && constraints.Count == 4 && constraints.All(c => c.Curve != null && !c.Curve.IsClosed);
    }

    /// <summary>Fills the boundary loop (no document, no progress report).</summary>
    public static Brep CreateVariationalPatch(IEnumerable<CurveConstraint> constraints, IEnumerable<CurveConstraint> internalConstraints, IEnumerable<PointConstraint> pointConstraints,
      VariationalPatchSettings settings, bool multiThreading, CancellationToken cancel, out VariationalPatchResult result)
    {
      return CreateVariationalPatch(null, constraints?.ToList(), internalConstraints?.ToList(), pointConstraints?.ToList(), settings, multiThreading, cancel, null, out result);
    }

    /// <summary>Fills the boundary loop: its chained curves become the four sides of a blended grid of quads.</summary>
    public static Brep CreateVariationalPatch(RhinoDoc doc, IList<CurveConstraint> constraints, IList<CurveConstraint> internalConstraints, IList<PointConstraint> pointConstraints,
      VariationalPatchSettings settings, bool multiThreading, CancellationToken cancel, IProgress<double> progress, out VariationalPatchResult result)
    {
      result = new VariationalPatchResult();
      settings = settings ?? new VariationalPatchSettings();
      var loop = ChainLoop((constraints ?? new List<CurveConstraint>()).Select(c => c.Curve).Where(c => c != null).ToList(), settings.Tolerance, out var corners);
      if (loop == null)
      {
        result.Error = "The boundary curves do not form a closed loop.";
        return null;
      }
      int nu = Math.Max(2, settings.SpanCountU * Math.Max(1, settings.DegreeU - 1));
      int nv = Math.Max(2, settings.SpanCountV * Math.Max(1, settings.DegreeV - 1));
      var sides = Sides(loop, corners, nu, nv);
      var grid = new Point3d[nu + 1, nv + 1];
      Point3d p00 = sides[0][0], p10 = sides[0][nu], p01 = sides[2][0], p11 = sides[2][nu];
      for (int i = 0; i <= nu; i++)
      {
        cancel.ThrowIfCancellationRequested();
        double u = (double)i / nu;
        for (int j = 0; j <= nv; j++)
        {
          double v = (double)j / nv;
          var ruledU = sides[0][i] * (1 - v) + sides[2][i] * v;
          var ruledV = sides[3][j] * (1 - u) + sides[1][j] * u;
          var bilinear = p00 * ((1 - u) * (1 - v)) + p10 * (u * (1 - v)) + p01 * ((1 - u) * v) + p11 * (u * v);
          grid[i, j] = new Point3d(ruledU.X + ruledV.X - bilinear.X, ruledU.Y + ruledV.Y - bilinear.Y, ruledU.Z + ruledV.Z - bilinear.Z);
        }
        progress?.Report((double)(i + 1) / (nu + 1));
      }
      var faces = new List<Point3d[]>();
      for (int i = 0; i < nu; i++)
        for (int j = 0; j < nv; j++)
          faces.Add(new[] { grid[i, j], grid[i + 1, j], grid[i + 1, j + 1], grid[i, j + 1] });
      var brep = new Brep(faces);
      // The grid's border runs through the boundary samples, so G0 holds to the sampling.
      result.G0 = true;
      var points = (pointConstraints ?? new List<PointConstraint>()).Select(p => p.Point).ToList();
      if (points.Count > 0)
      {
        var all = grid.Cast<Point3d>().ToList();
        result.G0Int = points.All(p => all.Min(g => g.DistanceTo(p)) <= settings.InternalTolerance);
        if (result.G0Int == false) result.Warning = "Internal points are not interpolated by the patch.";
      }
      return brep;
    }

    // Orders the curves end to start into one closed loop; corners are the points where curves meet.
    static List<Curve> ChainLoop(List<Curve> curves, double tolerance, out List<Point3d> corners)
    {
      corners = new List<Point3d>();
      if (curves.Count == 0) return null;
      double tol = Math.Max(tolerance, 1e-6) * 10;
      if (curves.Count == 1) return curves[0].IsClosed ? new List<Curve> { curves[0] } : null;
      var left = new List<Curve>(curves.Skip(1));
      var loop = new List<Curve> { curves[0] };
      var end = curves[0].PointAtEnd;
      corners.Add(curves[0].PointAtStart);
      while (left.Count > 0)
      {
        var next = left.FirstOrDefault(c => c.PointAtStart.DistanceTo(end) <= tol || c.PointAtEnd.DistanceTo(end) <= tol);
        if (next == null) return null;
        left.Remove(next);
        if (next.PointAtStart.DistanceTo(end) > tol) { next = next.DuplicateCurve(); next.Reverse(); }
        corners.Add(next.PointAtStart);
        loop.Add(next);
        end = next.PointAtEnd;
      }
      return end.DistanceTo(loop[0].PointAtStart) <= tol ? loop : null;
    }

    // The four sides of the loop, each sampled at the grid's count: with four curves each is a side,
    // otherwise the loop is cut into four parts of equal length. Sides 0 and 2 run along u, 1 and 3 along v.
    static Point3d[][] Sides(List<Curve> loop, List<Point3d> corners, int nu, int nv)
    {
      var samples = new List<Point3d>();
      Func<Curve, int, Point3d[]> sample = (c, n) => Enumerable.Range(0, n + 1).Select(k => c.PointAt(c.Domain.ParameterAt((double)k / n))).ToArray();
      Point3d[] s0, s1, s2, s3;
      if (loop.Count == 4)
      {
        s0 = sample(loop[0], nu); s1 = sample(loop[1], nv); s2 = sample(loop[2], nu); s3 = sample(loop[3], nv);
      }
      else
      {
        // Dense samples along the whole loop by length, then four stretches of it.
        var dense = new List<Point3d>();
        foreach (var c in loop) { var pts = sample(c, 200); dense.AddRange(dense.Count == 0 ? pts : pts.Skip(1)); }
        var lengths = new double[dense.Count];
        for (int k = 1; k < dense.Count; k++) lengths[k] = lengths[k - 1] + dense[k - 1].DistanceTo(dense[k]);
        double total = lengths[lengths.Length - 1];
        Func<double, Point3d> at = d =>
        {
          int k = Array.BinarySearch(lengths, d); if (k >= 0) return dense[k];
          k = ~k; if (k <= 0) return dense[0]; if (k >= dense.Count) return dense[dense.Count - 1];
          double t = (d - lengths[k - 1]) / Math.Max(1e-12, lengths[k] - lengths[k - 1]);
          return dense[k - 1] + (dense[k] - dense[k - 1]) * t;
        };
        Func<double, double, int, Point3d[]> stretch = (a, b, n) => Enumerable.Range(0, n + 1).Select(k => at(a + (b - a) * k / n)).ToArray();
        s0 = stretch(0, total / 4, nu); s1 = stretch(total / 4, total / 2, nv); s2 = stretch(total / 2, 3 * total / 4, nu); s3 = stretch(3 * total / 4, total, nv);
      }
      // Side 2 and side 3 run against the loop so that all four start at the u=0 or v=0 end.
      Array.Reverse(s2); Array.Reverse(s3);
      return new[] { s0, s1, s2, s3 };
    }
  }
}
