// Stand-in for the host's developable-surface helpers: rulings between two rails are placed where the
// rails' tangents and the ruling lie in one plane (no twist), found by sampling and refining.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public static class DevelopableSrf
  {
    /// <summary>How far the ruling from rail0(t0) to rail1(t1) twists: |T0 . (T1 x R)| of the unit tangents and the unit ruling; 0 for a developable ruling.</summary>
    static double Twist(Curve rail0, double t0, Curve rail1, double t1)
    {
      var r = rail1.PointAt(t1) - rail0.PointAt(t0);
      if (!r.Unitize()) return double.MaxValue;
      var a = rail0.TangentAt(t0); var b = rail1.TangentAt(t1);
      return Math.Abs(a * Vector3d.CrossProduct(b, r));
    }

    /// <summary>
    /// The parameter on rail1 within the domain where the ruling from rail0(t0) twists least, in
    /// <paramref name="t1out"/>, and that twist in <paramref name="twist"/>. False when a rail or the domain is missing.
    /// </summary>
    public static bool RulingMinTwist(Curve rail0, double t0, Curve rail1, double t1, Interval domain1, ref double t1out, ref double twist)
    {
      if (rail0 == null || rail1 == null || !domain1.IsValid) return false;
      const int samples = 48;
      double best = double.MaxValue, bestT = t1;
      if (domain1.IncludesParameter(t1)) { best = Twist(rail0, t0, rail1, t1); bestT = t1; }
      for (int i = 0; i <= samples; i++)
      {
        double t = domain1.ParameterAt((double)i / samples);
        double w = Twist(rail0, t0, rail1, t);
        if (w < best) { best = w; bestT = t; }
      }
      double step = domain1.Length / samples;
      for (int k = 0; k < 30; k++)
      {
        step *= 0.5;
        foreach (double t in new[] { bestT - step, bestT + step })
        {
          if (t < domain1.Min || t > domain1.Max) continue;
          double w = Twist(rail0, t0, rail1, t);
          if (w < best) { best = w; bestT = t; }
        }
      }
      t1out = bestT;
      twist = best;
      return true;
    }

    /// <summary>
    /// Moves the rail1 end of each inner ruling (X on rail0, Y on rail1) to where it twists least,
    /// between its neighbours' ends so the rulings stay in order; the first and last stay. False
    /// when a rail or the rulings are missing, or there is no inner ruling.
    /// </summary>
    public static bool UntwistRulings(Curve rail0, Curve rail1, ref IEnumerable<Point2d> rulings)
    {
      if (rail0 == null || rail1 == null || rulings == null) return false;
      var list = rulings.ToList();
      if (list.Count < 3) return false;
      for (int i = 1; i < list.Count - 1; i++)
      {
        double lo = list[i - 1].Y, hi = list[i + 1].Y;
        if (!(hi > lo)) continue;
        var window = new Interval(lo + 0.01 * (hi - lo), hi - 0.01 * (hi - lo));
        double t1 = list[i].Y, twist = 0;
        if (RulingMinTwist(rail0, list[i].X, rail1, list[i].Y, window, ref t1, ref twist))
          list[i] = new Point2d(list[i].X, t1);
      }
      rulings = list;
      return true;
    }
  }
}
