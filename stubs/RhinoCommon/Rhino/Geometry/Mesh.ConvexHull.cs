// Stand-in for the host's 3-D convex hull of points: an incremental hull of triangles, whose coplanar
// neighbours are then joined into the hull's polygonal faces.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>
    /// The convex hull of the points as a closed triangle mesh, or null when the points span no volume.
    /// hullFacets holds, for each flat face of the hull, the indices (into points) of its corners in
    /// counter-clockwise order seen from outside; triangles whose normals differ by less than the
    /// angle tolerance and whose corners lie within the tolerance of one plane form one face.
    /// </summary>
    public static Mesh CreateConvexHull3D(IEnumerable<Point3d> points, out int[][] hullFacets, double tolerance, double angleTolerance)
    {
      hullFacets = null;
      var p = points?.ToArray();
      if (p == null || p.Length < 4) return null;
      double tol = Math.Max(tolerance, RhinoMath.ZeroTolerance);

      // A starting tetrahedron of far apart points.
      int i0 = 0, i1 = -1, i2 = -1, i3 = -1;
      double best = tol;
      for (int i = 0; i < p.Length; i++) { double d = p[i].DistanceTo(p[i0]); if (d > best) { best = d; i1 = i; } }
      if (i1 < 0) return null;
      var line = new Line(p[i0], p[i1]);
      best = tol;
      for (int i = 0; i < p.Length; i++) { double d = line.DistanceTo(p[i], false); if (d > best) { best = d; i2 = i; } }
      if (i2 < 0) return null;
      var basePlane = new Plane(p[i0], p[i1], p[i2]);
      best = tol;
      for (int i = 0; i < p.Length; i++) { double d = Math.Abs(basePlane.DistanceTo(p[i])); if (d > best) { best = d; i3 = i; } }
      if (i3 < 0) return null;

      var faces = new List<int[]>();
      Point3d inside = (p[i0] + p[i1] + p[i2] + p[i3]) / 4;
      Func<int, int, int, int[]> outward = (a, b, c) =>
        Vector3d.CrossProduct(p[b] - p[a], p[c] - p[a]) * (inside - p[a]) > 0 ? new[] { a, c, b } : new[] { a, b, c };
      faces.Add(outward(i0, i1, i2)); faces.Add(outward(i0, i1, i3)); faces.Add(outward(i0, i2, i3)); faces.Add(outward(i1, i2, i3));

      Func<int[], int, double> height = (f, i) =>
      {
        var n = Vector3d.CrossProduct(p[f[1]] - p[f[0]], p[f[2]] - p[f[0]]);
        n.Unitize();
        return n * (p[i] - p[f[0]]);
      };

      for (int i = 0; i < p.Length; i++)
      {
        if (i == i0 || i == i1 || i == i2 || i == i3) continue;
        // A point within the tolerance of the hull is left out; one beyond it sees every face it is
        // strictly above, so the faces it replaces stay one patch and the hull stays convex.
        if (!faces.Any(f => height(f, i) > tol)) continue;
        var visible = faces.Where(f => height(f, i) > RhinoMath.ZeroTolerance).ToList();
        // The horizon: edges of visible faces whose reverse is on no visible face.
        var edges = new HashSet<(int, int)>();
        foreach (var f in visible)
          for (int k = 0; k < 3; k++) edges.Add((f[k], f[(k + 1) % 3]));
        foreach (var f in visible) faces.Remove(f);
        foreach (var e in edges)
          if (!edges.Contains((e.Item2, e.Item1))) faces.Add(new[] { e.Item1, e.Item2, i });
      }

      // Join coplanar neighbours.
      var normals = faces.Select(f => { var n = Vector3d.CrossProduct(p[f[1]] - p[f[0]], p[f[2]] - p[f[0]]); n.Unitize(); return n; }).ToArray();
      var group = Enumerable.Range(0, faces.Count).ToArray();
      Func<int, int> root = null;
      root = k => group[k] == k ? k : (group[k] = root(group[k]));
      var edgeFace = new Dictionary<(int, int), int>();
      for (int f = 0; f < faces.Count; f++)
        for (int k = 0; k < 3; k++) edgeFace[(faces[f][k], faces[f][(k + 1) % 3])] = f;
      double cosTol = Math.Cos(Math.Max(angleTolerance, 0));
      for (int f = 0; f < faces.Count; f++)
        for (int k = 0; k < 3; k++)
        {
          if (!edgeFace.TryGetValue((faces[f][(k + 1) % 3], faces[f][k]), out int g)) continue;
          var plane = new Plane(p[faces[f][0]], normals[f]);
          if (normals[f] * normals[g] >= cosTol && faces[g].All(v => Math.Abs(plane.DistanceTo(p[v])) <= tol))
            group[root(f)] = root(g);
        }
      var facets = new List<int[]>();
      foreach (var members in Enumerable.Range(0, faces.Count).GroupBy(root))
      {
        var set = new HashSet<int>(members);
        // The boundary of the group: its edges whose reverse belongs to another group, chained into a loop.
        var next = new Dictionary<int, int>();
        foreach (int f in set)
          for (int k = 0; k < 3; k++)
          {
            int a = faces[f][k], b = faces[f][(k + 1) % 3];
            if (!(edgeFace.TryGetValue((b, a), out int g) && set.Contains(g))) next[a] = b;
          }
        var loop = new List<int>();
        int start = next.Keys.First(), v = start;
        do { loop.Add(v); v = next[v]; } while (v != start && loop.Count <= next.Count);
        facets.Add(loop.ToArray());
      }
      hullFacets = facets.ToArray();

      var mesh = new Mesh();
      var map = new Dictionary<int, int>();
      foreach (var f in faces)
      {
        var idx = f.Select(k => { if (!map.TryGetValue(k, out int m)) { m = mesh.Vertices.Add(p[k]); map[k] = m; } return m; }).ToArray();
        mesh.Faces.AddFace(idx[0], idx[1], idx[2]);
      }
      mesh.Normals.ComputeNormals();
      return mesh;
    }
  }
}
