// Stand-in for the host's variational fill entry points (FillSrf): curve input with parameter
// ranges, surface settings and normal constraints, over the patch engine stand-in.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    public class NormalConstraint
    {
      public NormalConstraint(Point3d point, Vector3d normal) { Point = point; Normal = normal; }
      public Point3d Point { get; }
      public Vector3d Normal { get; }
    }

    public class SurfaceSettings
    {
      public double Bending { get; set; } = 1.0;
      public double Stretching { get; set; }
      public double RocBending { get; set; }
      public int DegreeU { get; set; } = 3;
      public int DegreeV { get; set; } = 3;
      public int SpanCountU { get; set; } = 10;
      public int SpanCountV { get; set; } = 10;
      public RhinoVariationalDomain Domain { get; set; } = RhinoVariationalDomain.Untrimmed;
      public double UVRotation { get; set; }
      public int MaxRefinements { get; set; }
      public Surface InitialSurface { get; set; }
    }

    /// <summary>Cuts each curve to its parameter range (the whole curve when the range is unset) and pairs the boundary curves with their continuities.</summary>
    public static bool CreateVariationalCurveInput(IEnumerable<Curve> curves, IEnumerable<Interval> domains, IEnumerable<Continuity> continuities,
      IEnumerable<Curve> interiorCurves, IEnumerable<Interval> interiorDomains, double tolerance, double angleToleranceRadians,
      out IList<Curve> curvesOut, out IList<Continuity> continuitiesOut, out IList<Curve> interiorCurvesOut, out string error)
    {
      curvesOut = new List<Curve>(); continuitiesOut = new List<Continuity>(); interiorCurvesOut = new List<Curve>();
      error = string.Empty;
      var cs = (curves ?? Enumerable.Empty<Curve>()).ToList();
      var ds = (domains ?? Enumerable.Empty<Interval>()).ToList();
      var ks = (continuities ?? Enumerable.Empty<Continuity>()).ToList();
      var ics = (interiorCurves ?? Enumerable.Empty<Curve>()).ToList();
      var ids = (interiorDomains ?? Enumerable.Empty<Interval>()).ToList();
      if (cs.Count != ks.Count || cs.Count != ds.Count || ics.Count != ids.Count || cs.Any(c => c == null) || ics.Any(c => c == null))
      {
        error = "Each curve needs a continuity and a domain.";
        return false;
      }
      Func<Curve, Interval, Curve> cut = (c, d) => d.IsValid && !d.IsSingleton ? (c.Trim(d) ?? c) : c;
      for (int i = 0; i < cs.Count; i++) { curvesOut.Add(cut(cs[i], ds[i])); continuitiesOut.Add(ks[i]); }
      for (int i = 0; i < ics.Count; i++) interiorCurvesOut.Add(cut(ics[i], ids[i]));
      return true;
    }

    /// <summary>Fills the boundary loop with the patch engine stand-in; normal constraints are not evaluated.</summary>
    public static Brep CreateVariationalPatch(IEnumerable<CurveConstraint> constraints, IEnumerable<CurveConstraint> internalConstraints,
      IEnumerable<PointConstraint> pointConstraints, IEnumerable<NormalConstraint> normalConstraints, SurfaceSettings surfaceSettings,
      double tolerance, double angleToleranceRadians, double curvatureTolerance, double internalTolerance, bool multiThreading,
      CancellationToken cancel, IProgress<double> progress, out bool g0Internal, out bool g0, out bool g1, out bool g2, out string warning, out string error)
    {
      var s = surfaceSettings ?? new SurfaceSettings();
      var settings = new VariationalPatchSettings
      {
        Tolerance = tolerance, InternalTolerance = internalTolerance, AngleToleranceRadians = angleToleranceRadians,
        Bending = s.Bending, Stretching = s.Stretching, RocBending = s.RocBending, DegreeU = s.DegreeU, DegreeV = s.DegreeV,
        SpanCountU = s.SpanCountU, SpanCountV = s.SpanCountV, MaxRefinements = s.MaxRefinements, Domain = s.Domain,
        UVRotation = s.UVRotation, InitialSurface = s.InitialSurface,
      };
      var brep = CreateVariationalPatch(null, constraints?.ToList(), internalConstraints?.ToList(), pointConstraints?.ToList(), settings, multiThreading, cancel, progress, out var result);
      g0Internal = result.G0Int ?? false;
      g0 = result.G0 ?? false;
      g1 = result.G1 ?? false;
      g2 = result.G2 ?? false;
      warning = result.Warning;
      error = result.Error;
      return brep;
    }
  }
}
