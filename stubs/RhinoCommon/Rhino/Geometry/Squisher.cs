// Stand-in for the host's squish: a shape's mesh is unfolded into the world XY plane face by face, each triangle keeping
// the lengths of its edges. That is exact for shapes that unroll (cylinders, cones); elsewhere seams open, or, with the
// topology kept, the faces stretch. The flat result remembers its 3-D mesh for this session, so marks can be carried
// between the two.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public class Squisher : IDisposable
  {
    const string MappingKey = "Squish.Mapping";
    static readonly Dictionary<string, Tuple<Mesh, Mesh>> s_mappings = new Dictionary<string, Tuple<Mesh, Mesh>>();
    Mesh m_2d, m_3d;

    public Squisher() { }
    public void Dispose() { }

    /// <summary>The flat mesh of the last squish (when the mapping was kept).</summary>
    public Mesh Get2dMesh() { return m_2d?.DuplicateMesh(); }
    /// <summary>The 3-D mesh of the last squish, face for face with the flat one (when the mapping was kept).</summary>
    public Mesh Get3dMesh() { return m_3d?.DuplicateMesh(); }
    /// <summary>The edges of the flat mesh, each once.</summary>
    public Line[] GetLengthConstrained2dLines() { return m_2d == null ? null : Edges(m_2d).Select(e => new Line(m_2d.m_vertices[e.Item1], m_2d.m_vertices[e.Item2])).ToArray(); }
    /// <summary>The same edges on the 3-D mesh, in the same order.</summary>
    public Line[] GetLengthConstrained3dLines() { return m_3d == null ? null : Edges(m_2d).Select(e => new Line(m_3d.m_vertices[e.Item1], m_3d.m_vertices[e.Item2])).ToArray(); }

    public Mesh SquishMesh(SquishParameters squishParameters, Mesh mesh3d, IEnumerable<GeometryBase> marks, List<GeometryBase> newMarks)
    {
      if (squishParameters == null || mesh3d == null || !Unfold(mesh3d, squishParameters.PreserveTopology, out var flat, out var shape)) return null;
      Keep(squishParameters, flat, shape, marks, newMarks);
      var result = flat.DuplicateMesh();
      Tag(result, flat, shape);
      return result;
    }

    /// <summary>The surface's mesh unfolded, as a planar brep of the flat outline (with its holes).</summary>
    public Brep SquishSurface(SquishParameters squishParameters, Surface surface3d, IEnumerable<GeometryBase> marks, List<GeometryBase> newMarks)
    {
      var mesh = surface3d == null ? null : Mesh.CreateFromSurface(surface3d, MeshingParameters.Default);
      if (squishParameters == null || mesh == null || !Unfold(mesh, squishParameters.PreserveTopology, out var flat, out var shape)) return null;
      var outlines = flat.GetNakedEdges();
      var breps = outlines == null ? null : Brep.CreatePlanarBreps(outlines.Select(p => (Curve)new PolylineCurve(p)), 1e-6);
      if (breps == null || breps.Length == 0) return null;
      Keep(squishParameters, flat, shape, marks, newMarks);
      Tag(breps[0], flat, shape);
      return breps[0];
    }

    /// <summary>True when the geometry is a flat pattern made by a squish of this session.</summary>
    public static bool Is2dPatternSquished(GeometryBase geometry) { return Mapping(geometry) != null; }

    /// <summary>The marks on the flat pattern carried onto its 3-D shape, one for each mark (null where a mark cannot be carried); null for no pattern.</summary>
    public static IEnumerable<GeometryBase> SquishBack2dMarks(GeometryBase squishedGeometry, IEnumerable<GeometryBase> marks)
    {
      var mapping = Mapping(squishedGeometry);
      if (mapping == null || marks == null) return null;
      return marks.Select(m => Carry(m, mapping.Item1, mapping.Item2)).ToArray();
    }

    void Keep(SquishParameters sp, Mesh flat, Mesh shape, IEnumerable<GeometryBase> marks, List<GeometryBase> newMarks)
    {
      if (sp.SaveMapping) { m_2d = flat; m_3d = shape; }
      if (marks != null && newMarks != null)
        foreach (var m in marks) newMarks.Add(Carry(m, shape, flat));
    }

    static void Tag(GeometryBase result, Mesh flat, Mesh shape)
    {
      var id = Guid.NewGuid().ToString();
      lock (s_mappings) s_mappings[id] = Tuple.Create(flat, shape);
      result.SetUserString(MappingKey, id);
    }

    static Tuple<Mesh, Mesh> Mapping(GeometryBase geometry)
    {
      var id = geometry?.GetUserString(MappingKey);
      if (id == null) return null;
      lock (s_mappings) return s_mappings.TryGetValue(id, out var m) ? m : null;
    }

    /// <summary>A point, text dot, point cloud or curve moved from one mesh to the other by its place on the nearest face.</summary>
    static GeometryBase Carry(GeometryBase mark, Mesh from, Mesh to)
    {
      switch (mark)
      {
        case Point p:
          var q = CarryPoint(p.Location, from, to);
          return q.IsValid ? new Point(q) : null;
        case TextDot d:
          var dot = (TextDot)d.Duplicate();
          dot.Point = CarryPoint(d.Point, from, to);
          return dot.Point.IsValid ? dot : null;
        case PointCloud c:
          return new PointCloud(c.GetPoints().Select(x => CarryPoint(x, from, to)).Where(x => x.IsValid));
        case Curve curve:
          var ts = curve.DivideByCount(64, true);
          if (ts == null) return null;
          var pts = ts.Select(t => CarryPoint(curve.PointAt(t), from, to)).Where(x => x.IsValid).ToList();
          if (curve.IsClosed && pts.Count > 1) pts.Add(pts[0]);
          return pts.Count > 1 ? new PolylineCurve(pts) : null;
      }
      return null;
    }

    static Point3d CarryPoint(Point3d point, Mesh from, Mesh to)
    {
      var mp = from.ClosestMeshPoint(point, 0);
      if (mp == null) return Point3d.Unset;
      var f = to.m_faces[mp.FaceIndex];
      int[] v = { f.A, f.B, f.C, f.D };
      double x = 0, y = 0, z = 0;
      for (int i = 0; i < 4; i++) { var w = mp.T[i]; var p = to.m_vertices[v[i]]; x += w * p.X; y += w * p.Y; z += w * p.Z; }
      return new Point3d(x, y, z);
    }

    static IEnumerable<Tuple<int, int>> Edges(Mesh mesh)
    {
      var seen = new HashSet<long>();
      foreach (var f in mesh.m_faces)
        foreach (var e in new[] { Tuple.Create(f.A, f.B), Tuple.Create(f.B, f.C), Tuple.Create(f.C, f.A) })
          if (seen.Add(Key(e.Item1, e.Item2))) yield return e;
    }

    static long Key(int a, int b) { return a < b ? ((long)a << 32) | (uint)b : ((long)b << 32) | (uint)a; }

    /// <summary>The corner over the edge pi-pj at distances di and dj from them, on the left of pi->pj (side +1) or the right (side -1).</summary>
    static Point3d Apex(Point3d pi, Point3d pj, double di, double dj, int side)
    {
      double ex = pj.X - pi.X, ey = pj.Y - pi.Y, l = Math.Sqrt(ex * ex + ey * ey);
      if (l <= 0) return pi;
      double a = (di * di - dj * dj + l * l) / (2 * l), h = Math.Sqrt(Math.Max(0, di * di - a * a));
      double ux = ex / l, uy = ey / l;
      return new Point3d(pi.X + a * ux - side * h * uy, pi.Y + a * uy + side * h * ux, 0);
    }

    /// <summary>Lays the triangles of the mesh out flat, each next to a laid-out neighbour across their common edge;
    /// pieces that do not meet are laid out side by side along X. shape holds the 3-D mesh with the flat mesh's faces.</summary>
    static bool Unfold(Mesh source, bool preserveTopology, out Mesh flat, out Mesh shape)
    {
      flat = shape = null;
      var tri = source.DuplicateMesh();
      tri.Faces.ConvertQuadsToTriangles();
      var V = tri.m_vertices;
      var F = tri.m_faces;
      if (F.Count == 0) return false;
      var edgeFaces = new Dictionary<long, List<int>>();
      for (int f = 0; f < F.Count; f++)
        foreach (var k in new[] { Key(F[f].A, F[f].B), Key(F[f].B, F[f].C), Key(F[f].C, F[f].A) })
        {
          if (!edgeFaces.TryGetValue(k, out var list)) edgeFaces[k] = list = new List<int>();
          list.Add(f);
        }
      var placed = new int[F.Count][];
      var pts = new List<Point3d>();
      var of3d = new List<int>();
      var copies = new Dictionary<int, List<int>>();
      double tolerance = 1e-9 * Math.Max(1, tri.GetBoundingBox(true).Diagonal.Length);
      int Use(int v, Point3d p)
      {
        if (copies.TryGetValue(v, out var list))
        {
          if (preserveTopology) return list[0];
          foreach (var i in list) if (pts[i].DistanceTo(p) <= 1e3 * tolerance) return i;
        }
        else copies[v] = list = new List<int>();
        pts.Add(p); of3d.Add(v); list.Add(pts.Count - 1);
        return pts.Count - 1;
      }
      double offset = 0;
      for (int seed = 0; seed < F.Count; seed++)
      {
        if (placed[seed] != null) continue;
        int first = pts.Count;
        var s = F[seed];
        var a = new Point3d(offset, 0, 0);
        var b = new Point3d(offset + V[s.A].DistanceTo(V[s.B]), 0, 0);
        var c = Apex(a, b, V[s.A].DistanceTo(V[s.C]), V[s.B].DistanceTo(V[s.C]), 1);
        placed[seed] = new[] { Use(s.A, a), Use(s.B, b), Use(s.C, c) };
        var queue = new Queue<int>();
        queue.Enqueue(seed);
        while (queue.Count > 0)
        {
          int g = queue.Dequeue();
          int[] gc = { F[g].A, F[g].B, F[g].C };
          for (int e = 0; e < 3; e++)
          {
            int i = gc[e], j = gc[(e + 1) % 3];
            Point3d pi = pts[placed[g][e]], pj = pts[placed[g][(e + 1) % 3]], r = pts[placed[g][(e + 2) % 3]];
            double cross = (pj.X - pi.X) * (r.Y - pi.Y) - (pj.Y - pi.Y) * (r.X - pi.X);
            foreach (var h in edgeFaces[Key(i, j)])
            {
              if (placed[h] != null) continue;
              int[] hc = { F[h].A, F[h].B, F[h].C };
              int k = hc.FirstOrDefault(x => x != i && x != j);
              var pk = Apex(pi, pj, V[i].DistanceTo(V[k]), V[j].DistanceTo(V[k]), cross > 0 ? -1 : 1);
              placed[h] = hc.Select(x => x == i ? placed[g][e] : x == j ? placed[g][(e + 1) % 3] : Use(k, pk)).ToArray();
              queue.Enqueue(h);
            }
          }
        }
        double max = pts.Skip(first).Max(p => p.X), min = pts.Skip(first).Min(p => p.X);
        offset = max + Math.Max(1.0, 0.1 * (max - min));
      }
      flat = new Mesh();
      shape = new Mesh();
      for (int i = 0; i < pts.Count; i++) { flat.m_vertices.Add(pts[i]); shape.m_vertices.Add(V[of3d[i]]); }
      foreach (var p in placed) { flat.m_faces.Add(new MeshFace(p[0], p[1], p[2])); shape.m_faces.Add(new MeshFace(p[0], p[1], p[2])); }
      flat.Normals.ComputeNormals();
      shape.Normals.ComputeNormals();
      return true;
    }
  }
}
