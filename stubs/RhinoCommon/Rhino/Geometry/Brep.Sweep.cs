// Stand-in for the host's one-rail sweep: the sections are carried along the rail as polygon faces.
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    /// <summary>
    /// Sweeps the cross sections along the rail: each section is sampled, placed on the rail at the
    /// parameter nearest its start, moved along the rail and turned from its tangent there to the
    /// tangent at each station, and blended between neighbouring sections; consecutive stations
    /// are joined by quad faces.
    /// </summary>
    public static Brep[] CreateFromSweep(Curve rail, IEnumerable<Curve> crossSections, bool closed, double tolerance)
    {
      if (rail == null || crossSections == null) return new Brep[0];
      const int samples = 16, stations = 24;
      var shapes = new List<KeyValuePair<double, Point3d[]>>();
      var tangents = new Dictionary<double, Vector3d>();
      foreach (var section in crossSections)
      {
        if (section == null || !rail.ClosestPoint(section.PointAtStart, out double t)) continue;
        bool ring = section.IsClosed;
        var d = section.Domain;
        var pts = Enumerable.Range(0, ring ? samples : samples + 1).Select(j => section.PointAt(d.ParameterAt(j / (double)samples))).ToArray();
        // Section points relative to the rail point at t.
        var move = Geometry.Transform.Translation(Point3d.Origin - rail.PointAt(t));
        tangents[t] = rail.TangentAt(t);
        shapes.Add(new KeyValuePair<double, Point3d[]>(t, pts.Select(p => { p.Transform(move); return p; }).ToArray()));
      }
      if (shapes.Count == 0) return new Brep[0];
      shapes.Sort((a, b) => a.Key.CompareTo(b.Key));
      bool ringShapes = shapes[0].Value.Length == samples;
      var rd = rail.Domain;
      var rows = new List<Point3d[]>();
      for (int i = 0; i <= stations; i++)
      {
        if (closed && i == stations) { rows.Add(rows[0]); break; }
        double t = rd.ParameterAt(i / (double)stations);
        var shift = Geometry.Transform.Translation(rail.PointAt(t) - Point3d.Origin);
        System.Func<int, Point3d[]> placed = k =>
        {
          var turn = Geometry.Transform.Rotation(tangents[shapes[k].Key], rail.TangentAt(t), Point3d.Origin);
          return shapes[k].Value.Select(p => { p.Transform(turn); p.Transform(shift); return p; }).ToArray();
        };
        int at = shapes.FindLastIndex(s => s.Key <= t);
        if (at < 0) rows.Add(placed(0));
        else if (at == shapes.Count - 1) rows.Add(placed(at));
        else
        {
          double f = (t - shapes[at].Key) / (shapes[at + 1].Key - shapes[at].Key);
          rows.Add(placed(at).Zip(placed(at + 1), (a, b) => a + (b - a) * f).ToArray());
        }
      }
      var brep = new Brep();
      for (int i = 0; i + 1 < rows.Count; i++)
      {
        int n = rows[i].Length;
        for (int j = 0; j < (ringShapes ? n : n - 1); j++)
        {
          int jj = (j + 1) % n;
          brep.m_faces.Add(new List<Point3d> { rows[i][j], rows[i][jj], rows[i + 1][jj], rows[i + 1][j] });
        }
      }
      return brep.m_faces.Count == 0 ? new Brep[0] : new[] { brep };
    }
  }
}
