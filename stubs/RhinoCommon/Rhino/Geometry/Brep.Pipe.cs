// Stand-in for the host's pipe: rings of the radius carried along the rail as polygon faces, with flat
// polygon caps at the ends of an open rail (round caps are made flat too).
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Brep
  {
    public static Brep[] CreatePipe(Curve rail, double radius, bool localBlending, PipeCapMode cap, bool fitRail, double absoluteTolerance, double angleToleranceRadians)
    {
      if (rail == null || !(radius > 0)) return new Brep[0];
      const int samples = 16, stations = 24;
      var start = new Plane(rail.PointAtStart, rail.TangentAt(rail.Domain.T0));
      var ring = Enumerable.Range(0, samples).Select(j => start.PointAt(radius * System.Math.Cos(2 * System.Math.PI * j / samples), radius * System.Math.Sin(2 * System.Math.PI * j / samples)) - start.Origin).ToArray();
      var rows = new List<Point3d[]>();
      for (int i = 0; i <= stations; i++)
      {
        double t = rail.Domain.ParameterAt(i / (double)stations);
        var turn = Geometry.Transform.Rotation(start.ZAxis, rail.TangentAt(t), Point3d.Origin);
        var at = rail.PointAt(t);
        rows.Add(ring.Select(v => { var p = Point3d.Origin + v; p.Transform(turn); return at + (p - Point3d.Origin); }).ToArray());
      }
      var brep = new Brep();
      for (int i = 0; i + 1 < rows.Count; i++)
        for (int j = 0; j < samples; j++)
          brep.m_faces.Add(new List<Point3d> { rows[i][j], rows[i][(j + 1) % samples], rows[i + 1][(j + 1) % samples], rows[i + 1][j] });
      if (cap != PipeCapMode.None && !rail.IsClosed)
      {
        brep.m_faces.Add(rows[0].Reverse().ToList());
        brep.m_faces.Add(rows[rows.Count - 1].ToList());
      }
      return new[] { brep };
    }
  }
}
