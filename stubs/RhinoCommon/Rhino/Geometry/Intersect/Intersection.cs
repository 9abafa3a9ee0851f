// Stand-in for the host's intersection functions: lines with planes, lines and boxes.
using System;

namespace Rhino.Geometry.Intersect
{
  public static class Intersection
  {
    /// <summary>The parameter on the (infinite) line where it meets the plane; false when parallel.</summary>
    public static bool LinePlane(Line line, Plane plane, out double lineParameter)
    {
      lineParameter = 0;
      var n = plane.ZAxis;
      var d = line.To - line.From;
      double denom = n * d;
      if (Math.Abs(denom) <= RhinoMath.ZeroTolerance * Math.Max(1.0, d.Length)) return false;
      lineParameter = (n * (plane.Origin - line.From)) / denom;
      return true;
    }

    /// <summary>Closest parameters of two lines; with a tolerance above zero they must come that close.</summary>
    public static bool LineLine(Line lineA, Line lineB, out double a, out double b, double tolerance, bool finiteSegments)
    {
      a = b = 0;
      var d1 = lineA.To - lineA.From; var d2 = lineB.To - lineB.From; var r = lineA.From - lineB.From;
      double aa = d1 * d1, ee = d2 * d2, f = d2 * r;
      if (aa <= double.Epsilon || ee <= double.Epsilon) return false;
      double c = d1 * r, bb = d1 * d2, denom = aa * ee - bb * bb;
      if (Math.Abs(denom) <= RhinoMath.ZeroTolerance * aa * ee) return false;
      a = (bb * f - c * ee) / denom;
      b = (aa * f - bb * c) / denom;
      if (finiteSegments)
      {
        a = Math.Max(0, Math.Min(1, a));
        b = Math.Max(0, Math.Min(1, (bb * a + f) / ee));
        a = Math.Max(0, Math.Min(1, (bb * b - c) / aa));
      }
      if (tolerance > 0 && lineA.PointAt(a).DistanceTo(lineB.PointAt(b)) > tolerance) return false;
      return true;
    }
    public static bool LineLine(Line lineA, Line lineB, out double a, out double b) { return LineLine(lineA, lineB, out a, out b, 0.0, false); }

    /// <summary>The parameter interval of the line inside the box (slab method).</summary>
    public static bool LineBox(Line line, BoundingBox box, double tolerance, out Interval lineParameters)
    {
      lineParameters = Interval.Unset;
      if (!box.IsValid) return false;
      box.Inflate(Math.Max(0, tolerance));
      double t0 = double.NegativeInfinity, t1 = double.PositiveInfinity;
      double[] o = { line.From.X, line.From.Y, line.From.Z };
      var dv = line.To - line.From;
      double[] d = { dv.X, dv.Y, dv.Z };
      double[] mn = { box.Min.X, box.Min.Y, box.Min.Z }, mx = { box.Max.X, box.Max.Y, box.Max.Z };
      for (int i = 0; i < 3; i++)
      {
        if (Math.Abs(d[i]) < 1e-300) { if (o[i] < mn[i] || o[i] > mx[i]) return false; continue; }
        double s0 = (mn[i] - o[i]) / d[i], s1 = (mx[i] - o[i]) / d[i];
        if (s0 > s1) { var t = s0; s0 = s1; s1 = t; }
        t0 = Math.Max(t0, s0); t1 = Math.Min(t1, s1);
        if (t0 > t1) return false;
      }
      lineParameters = new Interval(t0, t1);
      return true;
    }
    public static bool LineBox(Line line, Box box, double tolerance, out Interval lineParameters)
    {
      var toBox = Transform.ChangeBasis(Plane.WorldXY, box.Plane);
      var local = line; local.Transform(toBox);
      return LineBox(local, new BoundingBox(box.X.Min, box.Y.Min, box.Z.Min, box.X.Max, box.Y.Max, box.Z.Max), tolerance, out lineParameters);
    }
  }
}
