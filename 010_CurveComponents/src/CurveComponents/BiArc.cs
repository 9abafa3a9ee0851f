/*
 * Builds a path from point A to point B that leaves A along tangent tA and arrives at B along tB,
 * using up to two tangent-joined circular arcs. Solve tries its cases in order. Tiny tangents or
 * an extreme factor give a single arc from Component_PolyArc.ARC_SED and Curve_SED. Same-direction
 * tangents go to CreateParallelBiArc. A single arc that already ends along tB is split. Otherwise
 * a quadratic gives the tangent lengths, and the factor, mapped through ToRatio, sets how the two
 * arcs share them.
 */
using Rhino;
using Rhino.Geometry;

namespace CurveComponents
{
  /// <summary>
  /// Static class containing routines for creating bi-arcs.
  /// </summary>
  public sealed class BiArc
  {
    private BiArc()
    {
    }

    /// <summary>
    /// Maps a factor to a ratio on a log scale from 0.001 to 1000. A factor of 0 gives 10^-3, 0.5
    /// gives 1 and 1 gives 10^3, and out-of-range factors are clamped first.
    /// </summary>
    private static double ToRatio(double factor)
    {
      factor = RhinoMath.Clamp(factor, 0.0, 1.0);
      factor = -3.0 + (factor * 6.0);
      return System.Math.Pow(10.0, factor);
    }

    /// <summary>
    /// Joins whichever arcs are valid: two valid arcs give a two-segment PolyCurve, one gives a
    /// single ArcCurve, and none gives null.
    /// </summary>
    private static Curve JoinArcs(Arc a, Arc b)
    {
      if (a.IsValid)
      {
        if (b.IsValid)
        {
          PolyCurve pc = new PolyCurve();
          pc.Append(a);
          pc.Append(b);
          return pc;
        }
        return new ArcCurve(a);
      }
      else
      {
        if (b.IsValid)
          return new ArcCurve(b);
      }
      return null;
    }

    public static bool Solve(Point3d pA, Vector3d tA, Point3d pB, Vector3d tB, out Arc segment0, out Arc segment1, out Curve curve)
    {
      // A factor of 0.5 maps to a ratio of 1, so both arcs get equal tangent lengths.
      return Solve(pA, tA, pB, tB, 0.5, out segment0, out segment1, out curve);
    }

    public static bool Solve(Point3d pA, Vector3d tA, Point3d pB, Vector3d tB, double factor, out Arc segment0, out Arc segment1, out Curve curve)
    {
      // Outputs are set to unset values first, so every early false return leaves them defined.
      segment0 = Arc.Unset;
      segment1 = Arc.Unset;
      curve = null;

      if (!pA.IsValid || !pB.IsValid || !tA.IsValid || !tB.IsValid)
        return false;

      bool t0_is_tiny = tA.IsTiny(1e-12);
      bool t1_is_tiny = tB.IsTiny(1e-12);

      if (t0_is_tiny && t1_is_tiny)
        return false;

      // With no usable start tangent, or a factor of 0 or less, the arc is built backwards from B
      // with the reversed end tangent and then reversed to run from A to B. Only segment1 is
      // filled.
      if (t0_is_tiny || factor <= 0.0)
      {
        segment1 = Component_PolyArc.ARC_SED(pB, pA, -tB);
        curve = Component_PolyArc.Curve_SED(pB, pA, -tB);
        segment1.Reverse();
        curve.Reverse();
        return true;
      }

      if (t1_is_tiny || factor >= 1.0)
      {
        segment0 = Component_PolyArc.ARC_SED(pA, pB, tA);
        curve = Component_PolyArc.Curve_SED(pA, pB, tA);
        return true;
      }

      // Make sure we are using unit tangents, since this a termination condition in the geometric solution below.
      tA.Unitize();
      tB.Unitize();

      // This vector points from B to A; coincident end points give no solution.
      Vector3d center_line = pA - pB;
      if (center_line.IsTiny(1e-12))
        return false;

      int parallel;

      if (tA.EpsilonEquals(tB, 1e-10))
        parallel = 1;
      else
        parallel = tA.IsParallelTo(tB, 1e-6);

      // Only same-direction tangents take this path; opposite tangents (-1) fall through to the
      // general case.
      if (parallel == 1)
        return CreateParallelBiArc(pA, pB, tA, factor, out segment0, out segment1, out curve);

      Arc arc = Component_PolyArc.ARC_SED(pA, pB, tA);
      if (arc.IsValid)
      {
        Interval domain = arc.AngleDomain;
        Vector3d tC = arc.TangentAt(domain.Max);
        // If the single arc from A already ends along tB, it is the answer and is split at the
        // factor's share of its angle domain. For example, a factor of 0.25 gives a first piece
        // covering the first quarter of the sweep.
        if (tC.IsParallelTo(tB, 1e-8) == 1)
        {
          segment0 = arc;
          segment1 = arc;
          segment0.Trim(arc.AngleDomain.ParameterIntervalAt(new Interval(0.0, factor)));
          segment1.Trim(arc.AngleDomain.ParameterIntervalAt(new Interval(factor, 1.0)));
          curve = new ArcCurve(arc);

          return true;
        }
      }

      double ratio = ToRatio(factor);
      // The tangent tips are A + tA·d·ratio and B − tB·d. Requiring their distance to equal
      // d·ratio + d gives a·d² + b·d + c = 0 with these coefficients, for unit tangents. Here a is
      // zero only when the tangents point the same way.
      double a = (ratio * 2) * ((tA * tB) - 1);
      if (System.Math.Abs(a) < RhinoMath.ZeroTolerance)
        return false;

      double b = ((center_line * 2) * ((tA * ratio) + tB));
      double c = center_line * center_line;

      double discriminant = (b * b) - (4 * a * c);
      if (discriminant < 0)
        return false;

      int iterations = 0;
      if (discriminant > 0)
      {
        discriminant = System.Math.Sqrt(discriminant);
        iterations = 2;
      }

      double a2_inv = 1.0 / (2 * a);
      // With a zero discriminant the loop runs once (i = −1) for the double root; otherwise it
      // tries both roots. Only a positive d puts the tips ahead of A and behind B.
      for (int i = -1; i < iterations; i += 2)
      {
        double d = ((-b) + (i * discriminant)) * a2_inv;

        if (d > 0)
        {
          Line tg = new Line(pA + tA * d * ratio, pB - tB * d);
          // The joint sits ratio·d from the first tip, equal to the first arc's tangent length, so
          // both arcs touch the tip-to-tip line there. With ratio 1 it is the midpoint.
          Point3d p = tg.PointAt((ratio * d) / (d + (ratio * d)));

          if (p.DistanceTo(pA) > RhinoMath.ZeroTolerance && p.DistanceTo(pB) > RhinoMath.ZeroTolerance)
          {
            segment0 = new Arc(pA, tA, p);
            if (!segment0.IsValid)
              return false;

            // Built from B with the reversed tangent, then reversed so it runs from the joint to
            // B.
            segment1 = new Arc(pB, -tB, p);
            segment1.Reverse();
            if (!segment1.IsValid)
              return false;

            curve = JoinArcs(segment0, segment1);
            return true;
          }
        }
      }

      // When no root gives a usable joint, a single curve from A along tA is returned, and success
      // depends on it being non-null.
      segment0 = Arc.Unset;
      segment1 = Arc.Unset;
      curve = Component_PolyArc.Curve_SED(pA, pB, tA);

      return curve != null;
    }

    /// <summary>
    /// Handles parallel end tangents: if the tangent runs along the line from A to B, the result is the
    /// line from A to B; otherwise the two arcs meet at a point part way from A to B set by the
    /// factor.
    /// </summary>
    private static bool CreateParallelBiArc(Point3d a, Point3d b, Vector3d t, double factor, out Arc segment0, out Arc segment1, out Curve curve)
    {
      Vector3d ab = b - a;
      // When the tangent runs along or against the chord, a straight line already meets both
      // tangents, so no arcs are made.
      if (t.IsParallelTo(ab, 1e-8) != 0)
      {
        segment0 = Arc.Unset;
        segment1 = Arc.Unset;
        curve = new LineCurve(a, b);
        return true;
      }

      // Keeps the meeting point strictly between the ends so neither arc is degenerate. For
      // example, a factor of 0.25 puts m a quarter of the way from a to b.
      factor = System.Math.Max(factor, 1e-8);
      factor = System.Math.Min(factor, 0.99999999);

      Point3d m = ((1.0 - factor) * a) + (factor * b);

      segment0 = Component_PolyArc.ARC_SED(a, m, t);
      // Built from b with the reversed tangent, then reversed so it ends at b.
      segment1 = Component_PolyArc.ARC_SED(b, m, -t);
      segment1.Reverse();
      curve = JoinArcs(segment0, segment1);
      return true;
    }
  }
}
