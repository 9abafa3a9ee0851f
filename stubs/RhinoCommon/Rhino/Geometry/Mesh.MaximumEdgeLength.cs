// Stand-in for the host's polygon mesh (continued): a planar brep face meshed with edges no longer
// than the meshing parameters' maximum: the polygon cut into triangles by ear clipping, then each
// triangle split into four at its edge midpoints until the longest edge is short enough.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>The triangles of the planar polygon with edges no longer than maxEdge; null for a polygon that is not planar.</summary>
    static Mesh CreateFromPlanarPolygon(List<Point3d> polygon, double maxEdge, double tolerance)
    {
      var loop = new List<Point3d>(polygon);
      if (loop.Count > 1 && loop[0].DistanceTo(loop[loop.Count - 1]) <= tolerance) loop.RemoveAt(loop.Count - 1);
      if (loop.Count < 3) return null;
      // Newell's normal of the polygon: the loop turns counter-clockwise about it.
      var normal = Brep.PolygonNormal(loop);
      if (!normal.Unitize()) return null;
      var plane = new Plane(loop[0], normal);
      double size = loop.Max(p => p.DistanceTo(loop[0]));
      if (loop.Any(p => Math.Abs(plane.DistanceTo(p)) > size * 1e-6)) return null;

      var flat = new List<Point2d>();
      foreach (var p in loop)
      {
        plane.ClosestParameter(p, out double u, out double v);
        flat.Add(new Point2d(u, v));
      }
      var triangles = EarClip(flat);
      if (triangles.Count == 0) return null;

      var mesh = new Mesh();
      mesh.m_vertices.AddRange(loop);
      // Each round halves every edge; midpoints are shared by the two triangles of an edge.
      double longest = triangles.Max(t => Math.Max(loop[t[0]].DistanceTo(loop[t[1]]), Math.Max(loop[t[1]].DistanceTo(loop[t[2]]), loop[t[2]].DistanceTo(loop[t[0]]))));
      for (; longest > maxEdge; longest *= 0.5)
      {
        var midpoints = new Dictionary<(int, int), int>();
        int Mid(int a, int b)
        {
          var key = a < b ? (a, b) : (b, a);
          if (!midpoints.TryGetValue(key, out int m))
          {
            m = mesh.m_vertices.Count;
            mesh.m_vertices.Add(0.5 * (mesh.m_vertices[a] + mesh.m_vertices[b]));
            midpoints[key] = m;
          }
          return m;
        }
        var split = new List<int[]>(triangles.Count * 4);
        foreach (var t in triangles)
        {
          int ab = Mid(t[0], t[1]), bc = Mid(t[1], t[2]), ca = Mid(t[2], t[0]);
          split.Add(new[] { t[0], ab, ca });
          split.Add(new[] { ab, t[1], bc });
          split.Add(new[] { ca, bc, t[2] });
          split.Add(new[] { ab, bc, ca });
        }
        triangles = split;
      }
      foreach (var t in triangles) mesh.m_faces.Add(new MeshFace(t[0], t[1], t[2]));
      mesh.Normals.ComputeNormals();
      return mesh;
    }

    /// <summary>The triangles (counter-clockwise index triples) of a simple polygon, by cutting off ears.</summary>
    static List<int[]> EarClip(List<Point2d> points)
    {
      var result = new List<int[]>();
      var idx = Enumerable.Range(0, points.Count).ToList();
      double area = 0;
      for (int i = 0; i < points.Count; i++)
      {
        var a = points[i]; var b = points[(i + 1) % points.Count];
        area += a.X * b.Y - b.X * a.Y;
      }
      if (area < 0) idx.Reverse();
      double Cross(Point2d o, Point2d a, Point2d b) => (a.X - o.X) * (b.Y - o.Y) - (a.Y - o.Y) * (b.X - o.X);
      while (idx.Count > 3)
      {
        bool cut = false;
        for (int k = 0; k < idx.Count && !cut; k++)
        {
          int i0 = idx[(k + idx.Count - 1) % idx.Count], i1 = idx[k], i2 = idx[(k + 1) % idx.Count];
          Point2d a = points[i0], b = points[i1], c = points[i2];
          if (Cross(a, b, c) <= 0) continue;
          // An ear holds no other corner (corners at its own corners, as a slit to a hole makes, do not count).
          bool holds = idx.Any(j => j != i0 && j != i1 && j != i2
            && points[j] != a && points[j] != b && points[j] != c
            && Cross(a, b, points[j]) >= 0 && Cross(b, c, points[j]) >= 0 && Cross(c, a, points[j]) >= 0);
          if (holds) continue;
          result.Add(new[] { i0, i1, i2 });
          idx.RemoveAt(k);
          cut = true;
        }
        // A polygon with no ear left (it crosses itself) is not cut further.
        if (!cut) return result;
      }
      if (Cross(points[idx[0]], points[idx[1]], points[idx[2]]) > 0) result.Add(new[] { idx[0], idx[1], idx[2] });
      return result;
    }
  }
}
