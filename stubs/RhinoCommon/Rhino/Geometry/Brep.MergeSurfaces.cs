// Stand-in for the host's merge of two untrimmed surfaces that share a whole side into one NURBS surface.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    /// <summary>
    /// One NURBS surface over both breps' first faces, which must meet along a whole side within the
    /// tolerance (else null). Smooth blends the two across the seam (a cubic fit with no knot there);
    /// otherwise the seam keeps its kink (a full knot there). Where several sides meet, the pair
    /// nearest the pick points (surface parameters; unset picks are ignored) is merged.
    /// </summary>
    public static Brep MergeSurfaces(Brep brepA, Brep brepB, double tolerance, double angleToleranceRadians, Point2d pointA, Point2d pointB, double roundness, bool smooth)
    {
      if (brepA == null || brepB == null || brepA.Faces.Count < 1 || brepB.Faces.Count < 1) return null;
      Surface sa = brepA.Faces[0].UnderlyingSurface(), sb = brepB.Faces[0].UnderlyingSurface();
      tolerance = Math.Max(tolerance, RhinoMath.SqrtEpsilon);
      const int samples = 9;
      (int side, bool reversed, int otherSide, double score) best = (-1, false, -1, double.MaxValue);
      for (int ka = 0; ka < 4; ka++)
        for (int kb = 0; kb < 4; kb++)
          foreach (bool rev in new[] { false, true })
          {
            bool touching = true;
            for (int i = 0; i <= samples && touching; i++)
            {
              double t = (double)i / samples;
              touching = Across(sa, ka, false, 1, t).DistanceTo(Across(sb, kb, true, 0, rev ? 1 - t : t)) <= tolerance;
            }
            if (!touching) continue;
            double score = 0;
            if (pointA.IsValid) score += Across(sa, ka, false, 1, 0.5).DistanceTo(sa.PointAt(pointA.X, pointA.Y));
            if (pointB.IsValid) score += Across(sb, kb, true, 0, 0.5).DistanceTo(sb.PointAt(pointB.X, pointB.Y));
            if (score < best.score) best = (ka, rev, kb, score);
          }
      if (best.side < 0) return null;
      var (sideA, reversedB, sideB, _) = best;
      double LengthAcross(Surface s, int side, bool fromSide)
      {
        double len = 0;
        for (int i = 0; i < 8; i++) len += Across(s, side, fromSide, i / 8.0, 0.5).DistanceTo(Across(s, side, fromSide, (i + 1) / 8.0, 0.5));
        return len;
      }
      double la = LengthAcross(sa, sideA, false), lb = LengthAcross(sb, sideB, true);
      double wa = la + lb > 0 ? la / (la + lb) : 0.5;
      Point3d F(double s, double t)
      {
        return s <= wa ? Across(sa, sideA, false, wa > 0 ? s / wa : 1, t) : Across(sb, sideB, true, (s - wa) / (1 - wa), reversedB ? 1 - t : t);
      }
      var interiorS = new List<double>();
      const int spans = 12;
      for (int i = 1; i < spans; i++) interiorS.Add((double)i / spans);
      if (!smooth)
      {
        interiorS.RemoveAll(x => Math.Abs(x - wa) < 0.5 / spans);
        for (int k = 0; k < 3; k++) interiorS.Add(wa);
        interiorS.Sort();
      }
      var interiorT = Enumerable.Range(1, 7).Select(i => i / 8.0);
      var knotsS = BSplineFit.ClampedKnots(4, new Interval(0, 1), interiorS);
      var knotsT = BSplineFit.ClampedKnots(4, new Interval(0, 1), interiorT);
      var merged = BSplineFit.FitSurface(F, 4, knotsS, 4, knotsT);
      return merged?.ToBrep();
    }

    /// <summary>
    /// A point of the surface in coordinates tied to one side (0 south v=min, 1 east u=max, 2 north v=max,
    /// 3 west u=min): t runs along the side; s runs across, reaching the side at s = 1, or leaving
    /// it at s = 0 when fromSide is set.
    /// </summary>
    static Point3d Across(Surface surface, int side, bool fromSide, double s, double t)
    {
      var du = surface.Domain(0); var dv = surface.Domain(1);
      double toward = fromSide ? 1 - s : s;
      switch (side)
      {
        case 0: return surface.PointAt(du.ParameterAt(t), dv.ParameterAt(1 - toward));
        case 1: return surface.PointAt(du.ParameterAt(toward), dv.ParameterAt(t));
        case 2: return surface.PointAt(du.ParameterAt(t), dv.ParameterAt(toward));
        default: return surface.PointAt(du.ParameterAt(1 - toward), dv.ParameterAt(t));
      }
    }
  }
}
