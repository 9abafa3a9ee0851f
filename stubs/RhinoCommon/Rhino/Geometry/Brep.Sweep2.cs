// Stand-in for the host's two-rail sweep of straight sections: the ruled surface through the
// sections, as polygon faces between the rails.
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    /// <summary>
    /// Sweeps the sections along two rails: each section is placed at the rail parameters nearest
    /// its ends, and between neighbouring sections the rails are walked in step (8 stations a span),
    /// straight lines joining them; consecutive lines are joined by quad faces. Closed joins the
    /// last section back to the first. One brep, or none when fewer than two sections fit.
    /// </summary>
    public static Brep[] CreateFromSweep(Curve rail1, Curve rail2, IEnumerable<Curve> crossSections, bool closed, double tolerance)
    {
      if (rail1 == null || rail2 == null || crossSections == null) return new Brep[0];
      var stations = new List<(double t1, double t2)>();
      foreach (var section in crossSections)
      {
        if (section == null || !rail1.ClosestPoint(section.PointAtStart, out double a) || !rail2.ClosestPoint(section.PointAtEnd, out double b)) continue;
        stations.Add((a, b));
      }
      stations.Sort((x, y) => x.t1.CompareTo(y.t1));
      if (stations.Count < 2) return new Brep[0];
      if (closed) stations.Add((stations[0].t1 + rail1.Domain.Length, stations[0].t2 + rail2.Domain.Length));
      Point3d At(Curve rail, double t)
      {
        var d = rail.Domain;
        if (t > d.Max) t -= d.Length;
        return rail.PointAt(t);
      }
      const int steps = 8;
      var rows = new List<(Point3d, Point3d)>();
      for (int i = 0; i + 1 < stations.Count; i++)
        for (int k = 0; k <= steps; k++)
        {
          if (k == 0 && i > 0) continue;
          double s = (double)k / steps;
          double a = stations[i].t1 + s * (stations[i + 1].t1 - stations[i].t1);
          double b = stations[i].t2 + s * (stations[i + 1].t2 - stations[i].t2);
          rows.Add((At(rail1, a), At(rail2, b)));
        }
      var faces = new List<Point3d[]>();
      for (int i = 0; i + 1 < rows.Count; i++)
      {
        var f = new[] { rows[i].Item1, rows[i + 1].Item1, rows[i + 1].Item2, rows[i].Item2 };
        var distinct = new List<Point3d>();
        foreach (var p in f) if (!distinct.Any(q => q.EpsilonEquals(p, RhinoMath.ZeroTolerance))) distinct.Add(p);
        if (distinct.Count >= 3) faces.Add(distinct.ToArray());
      }
      return faces.Count == 0 ? new Brep[0] : new[] { new Brep(faces) };
    }
  }
}
