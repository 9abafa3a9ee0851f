// Stand-in for the host's planar mesher: a Delaunay triangulation of the points (Bowyer-Watson),
// the outline and hard edges recovered by edge flips, and the faces outside the outline or inside
// the holes dropped (by the parity of outline crossings from each face's centre).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>A mesh of the region inside the closed loops (indices into points, each loop closing on its first index), with the points as vertices.</summary>
    public static Mesh CreateFromClosedPolylinesAndPoints(Point2d[] points, int[][] loops, bool delaunay, bool merge, double tolerance, out TesselationFailure failure)
    {
      failure = new TesselationFailure();
      var edges = new List<IndexPair>();
      foreach (var loop in loops ?? new int[0][])
        for (int i = 0; i + 1 < loop.Length; i++) edges.Add(new IndexPair(loop[i], loop[i + 1]));
      var mesh = TriangulatePlanar(points, points?.Length ?? 0, edges, null, edges.Count > 0, tolerance);
      if (mesh == null) failure = new TesselationFailure("The points span no area." + Environment.NewLine);
      return mesh;
    }

    /// <summary>
    /// The triangulation of the points; regionEdges are the outline and hole sides (a face is kept
    /// when a ray from its centre crosses them an odd number of times, or an even number when
    /// there is no outline), hardEdges other sides the faces must follow. Null when the points
    /// span no area.
    /// </summary>
    internal static Mesh TriangulatePlanar(Point2d[] input, int count, IEnumerable<IndexPair> regionEdges, IEnumerable<IndexPair> hardEdges, bool hasOutline, double tolerance)
    {
      if (input == null) return null;
      double tol = Math.Max(tolerance, RhinoMath.ZeroTolerance);
      // Coincident points become one.
      var pts = new List<Point2d>();
      var map = new int[Math.Min(count, input.Length)];
      for (int i = 0; i < map.Length; i++)
      {
        int j = pts.FindIndex(p => p.DistanceTo(input[i]) <= tol);
        if (j < 0) { j = pts.Count; pts.Add(input[i]); }
        map[i] = j;
      }
      int n = pts.Count;
      if (n < 3) return null;
      Func<IEnumerable<IndexPair>, List<IndexPair>> mapped = e => (e ?? new IndexPair[0])
        .Where(p => p.I >= 0 && p.J >= 0 && p.I < map.Length && p.J < map.Length && map[p.I] != map[p.J])
        .Select(p => new IndexPair(map[p.I], map[p.J])).ToList();
      var region = mapped(regionEdges);
      var constraints = region.Concat(mapped(hardEdges)).ToList();

      Func<int, int, int, double> orient = (a, b, c) =>
        (P(pts, b).X - P(pts, a).X) * (P(pts, c).Y - P(pts, a).Y) - (P(pts, b).Y - P(pts, a).Y) * (P(pts, c).X - P(pts, a).X);

      // Bowyer-Watson with a large enclosing triangle (vertices n, n+1, n+2).
      double minX = pts.Min(p => p.X), maxX = pts.Max(p => p.X), minY = pts.Min(p => p.Y), maxY = pts.Max(p => p.Y);
      double size = Math.Max(maxX - minX, maxY - minY) * 20 + 1;
      double cx = (minX + maxX) / 2, cy = (minY + maxY) / 2;
      pts.Add(new Point2d(cx - size, cy - size));
      pts.Add(new Point2d(cx + size, cy - size));
      pts.Add(new Point2d(cx, cy + size));
      var tris = new List<int[]> { new[] { n, n + 1, n + 2 } };
      for (int i = 0; i < n; i++)
      {
        var bad = tris.Where(t => InCircle(pts, t, pts[i])).ToList();
        var boundary = new List<(int, int)>();
        foreach (var t in bad)
          for (int k = 0; k < 3; k++)
          {
            int a = t[k], b = t[(k + 1) % 3];
            if (!bad.Any(o => o != t && HasEdge(o, b, a))) boundary.Add((a, b));
          }
        foreach (var t in bad) tris.Remove(t);
        foreach (var (a, b) in boundary) tris.Add(new[] { a, b, i });
      }
      tris.RemoveAll(t => t.Any(v => v >= n));
      if (tris.Count == 0) return null;

      // Recover the constrained sides by flipping the diagonals that cross them.
      foreach (var c in constraints)
      {
        if (tris.Any(t => HasEdge(t, c.I, c.J) || HasEdge(t, c.J, c.I))) continue;
        var crossing = new Queue<(int, int)>();
        foreach (var t in tris)
          for (int k = 0; k < 3; k++)
          {
            int a = t[k], b = t[(k + 1) % 3];
            if (a < b && Crosses(pts, a, b, c.I, c.J)) crossing.Enqueue((a, b));
          }
        for (int guard = 0; crossing.Count > 0 && guard < 100000; guard++)
        {
          var (u, v) = crossing.Dequeue();
          var t1 = tris.FirstOrDefault(t => HasEdge(t, u, v));
          var t2 = tris.FirstOrDefault(t => HasEdge(t, v, u));
          if (t1 == null || t2 == null) continue;
          int p = t1.First(x => x != u && x != v), q = t2.First(x => x != u && x != v);
          // Only a convex quadrilateral can be flipped.
          if (!(orient(p, q, u) * orient(p, q, v) < 0)) { crossing.Enqueue((u, v)); continue; }
          tris.Remove(t1); tris.Remove(t2);
          // t1 runs u->v->p, t2 runs v->u->q: the new faces keep that turning.
          tris.Add(new[] { p, q, v });
          tris.Add(new[] { q, p, u });
          if (Crosses(pts, p, q, c.I, c.J)) crossing.Enqueue((Math.Min(p, q), Math.Max(p, q)));
        }
      }

      // Keep the faces inside the outline and outside the holes.
      if (region.Count > 0)
      {
        tris.RemoveAll(t =>
        {
          var m = new Point2d((pts[t[0]].X + pts[t[1]].X + pts[t[2]].X) / 3, (pts[t[0]].Y + pts[t[1]].Y + pts[t[2]].Y) / 3);
          int crossings = 0;
          foreach (var e in region)
          {
            Point2d a = pts[e.I], b = pts[e.J];
            if ((a.Y > m.Y) != (b.Y > m.Y) && m.X < a.X + (m.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y)) crossings++;
          }
          bool odd = crossings % 2 == 1;
          return hasOutline ? !odd : odd;
        });
      }
      if (tris.Count == 0) return null;

      var mesh = new Mesh();
      var index = new Dictionary<int, int>();
      Func<int, int> vertex = v =>
      {
        if (!index.TryGetValue(v, out int k)) { k = mesh.Vertices.Add(pts[v].X, pts[v].Y, 0.0); index[v] = k; }
        return k;
      };
      foreach (var t in tris)
      {
        if (orient(t[0], t[1], t[2]) > 0) mesh.Faces.AddFace(vertex(t[0]), vertex(t[1]), vertex(t[2]));
        else mesh.Faces.AddFace(vertex(t[0]), vertex(t[2]), vertex(t[1]));
      }
      mesh.Normals.ComputeNormals();
      return mesh;
    }

    static Point2d P(List<Point2d> pts, int i) { return pts[i]; }

    static bool HasEdge(int[] t, int a, int b)
    {
      for (int k = 0; k < 3; k++) if (t[k] == a && t[(k + 1) % 3] == b) return true;
      return false;
    }

    /// <summary>True when p lies inside the circle through the triangle's corners.</summary>
    static bool InCircle(List<Point2d> pts, int[] t, Point2d p)
    {
      Point2d a = pts[t[0]], b = pts[t[1]], c = pts[t[2]];
      double ax = a.X - p.X, ay = a.Y - p.Y, bx = b.X - p.X, by = b.Y - p.Y, cx = c.X - p.X, cy = c.Y - p.Y;
      double det = (ax * ax + ay * ay) * (bx * cy - cx * by) - (bx * bx + by * by) * (ax * cy - cx * ay) + (cx * cx + cy * cy) * (ax * by - bx * ay);
      double orientation = (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X);
      return orientation > 0 ? det > 0 : det < 0;
    }

    /// <summary>True when the segments ab and cd cross at a point inside both (sharing an end is no crossing).</summary>
    static bool Crosses(List<Point2d> pts, int a, int b, int c, int d)
    {
      if (a == c || a == d || b == c || b == d) return false;
      Func<Point2d, Point2d, Point2d, double> o = (p, q, r) => (q.X - p.X) * (r.Y - p.Y) - (q.Y - p.Y) * (r.X - p.X);
      double d1 = o(pts[c], pts[d], pts[a]), d2 = o(pts[c], pts[d], pts[b]);
      double d3 = o(pts[a], pts[b], pts[c]), d4 = o(pts[a], pts[b], pts[d]);
      return d1 * d2 < 0 && d3 * d4 < 0;
    }
  }
}
