// Stand-in for the host's mesh check and the repairs that go with it: defects counted from the
// faces and vertices, face orientation made consistent, faces on non-manifold edges taken out.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>Counts the defects the parameters ask for into them and describes them in the log; true when none.</summary>
    public bool Check(FileIO.TextLog textLog, ref MeshCheckParameters parameters)
    {
      var p = parameters;
      int n = m_vertices.Count;
      var topo = Enumerable.Range(0, n).Select(TopologyIndex).ToArray();
      var uses = EdgeUses();
      int defects = 0;
      void Report(bool check, int count, string what)
      {
        if (!check || count == 0) return;
        defects += count;
        textLog?.Print("Mesh has {0} {1}.\n", count, what);
      }

      p.DegenerateFaceCount = p.CheckForDegenerateFaces ? Enumerable.Range(0, m_faces.Count).Count(fi => !m_faces[fi].IsValid(n) || FaceArea(fi) <= RhinoMath.ZeroTolerance) : 0;
      Report(p.CheckForDegenerateFaces, p.DegenerateFaceCount, "degenerate faces");

      if (p.CheckForExtremelyShortEdges)
      {
        var edges = new HashSet<(int, int)>();
        foreach (var f in m_faces)
        {
          var idx = f.Indices();
          for (int k = 0; k < idx.Length; k++)
          {
            int a = idx[k], b = idx[(k + 1) % idx.Length];
            if (a < 0 || b < 0 || a >= n || b >= n) continue;
            if (m_vertices[a].DistanceTo(m_vertices[b]) <= RhinoMath.ZeroTolerance) edges.Add(a < b ? (a, b) : (b, a));
          }
        }
        p.ExtremelyShortEdgeCount = edges.Count;
      }
      else p.ExtremelyShortEdgeCount = 0;
      Report(p.CheckForExtremelyShortEdges, p.ExtremelyShortEdgeCount, "extremely short edges");

      if (p.CheckForDuplicateFaces)
      {
        var seen = new HashSet<string>();
        p.DuplicateFaceCount = m_faces.Count(f => !seen.Add(string.Join(",", f.Indices().Where(i => i >= 0 && i < n).Select(i => topo[i]).Distinct().OrderBy(i => i))));
      }
      else p.DuplicateFaceCount = 0;
      Report(p.CheckForDuplicateFaces, p.DuplicateFaceCount, "duplicate faces");

      p.NakedEdgeCount = p.CheckForNakedEdges ? uses.Values.Count(v => v.Count == 1) : 0;
      Report(p.CheckForNakedEdges, p.NakedEdgeCount, "naked edges");
      p.NonManifoldEdgeCount = p.CheckForNonManifoldEdges ? uses.Values.Count(v => v.Count > 2) : 0;
      Report(p.CheckForNonManifoldEdges, p.NonManifoldEdgeCount, "non-manifold edges");

      p.RandomFaceNormalCount = p.CheckForRandomFaceNormals ? FaceOrientation(out _) : 0;
      Report(p.CheckForRandomFaceNormals, p.RandomFaceNormalCount, "faces whose normals disagree with their neighbours'");

      int pieces = p.CheckForDisjointMeshes && m_faces.Count > 0 ? SplitDisjointPieces().Length : 0;
      p.DisjointMeshCount = pieces > 1 ? pieces : 0;
      Report(p.CheckForDisjointMeshes, p.DisjointMeshCount, "disjoint pieces");

      if (p.CheckForUnusedVertices)
      {
        var used = new HashSet<int>(m_faces.SelectMany(f => f.Indices()));
        p.UnusedVertexCount = Enumerable.Range(0, n).Count(i => !used.Contains(i));
      }
      else p.UnusedVertexCount = 0;
      Report(p.CheckForUnusedVertices, p.UnusedVertexCount, "unused vertices");

      p.InvalidNgonCount = p.CheckForInvalidNgons ? m_ngons.Count(g => g == null || g.FaceIndexList().Any(f => f >= m_faces.Count) || g.BoundaryVertexIndexList().Any(v => v >= n)) : 0;
      Report(p.CheckForInvalidNgons, p.InvalidNgonCount, "invalid n-gons");

      p.ZeroLengthNormalCount = p.NonUnitVectorNormalCount = p.VertexFaceNormalsDifferCount = 0;
      if (p.CheckForBadNormals && m_normals.Count == n)
      {
        p.ZeroLengthNormalCount = m_normals.Count(v => new Vector3d(v).Length <= RhinoMath.ZeroTolerance);
        p.NonUnitVectorNormalCount = m_normals.Count(v => { double l = new Vector3d(v).Length; return l > RhinoMath.ZeroTolerance && Math.Abs(l - 1) > 1e-3; });
        for (int fi = 0; fi < m_faces.Count; fi++)
        {
          if (!m_faces[fi].IsValid(n)) continue;
          var fn = Brep.PolygonNormal(FacePoints(fi));
          if (m_faces[fi].Indices().All(i => new Vector3d(m_normals[i]) * fn < 0)) p.VertexFaceNormalsDifferCount++;
        }
      }
      Report(p.CheckForBadNormals, p.ZeroLengthNormalCount, "zero length vertex normals");
      Report(p.CheckForBadNormals, p.NonUnitVectorNormalCount, "vertex normals that are not unit vectors");
      Report(p.CheckForBadNormals, p.VertexFaceNormalsDifferCount, "faces whose vertex normals point against the face");

      p.SelfIntersectingPairsCount = p.CheckForSelfIntersection ? SelfIntersectingPairs(topo) : 0;
      Report(p.CheckForSelfIntersection, p.SelfIntersectingPairsCount, "pairs of faces that intersect each other");

      if (defects == 0) textLog?.Print("This is a good mesh.\n");
      parameters = p;
      return defects == 0;
    }

    /// <summary>Walks each piece across its two-face edges from its first face; flip[i] tells whether face i runs
    /// against the first face of its piece. Returns how many faces are in the smaller group of each piece.</summary>
    internal int FaceOrientation(out bool[] flip)
    {
      var topo = Enumerable.Range(0, m_vertices.Count).Select(TopologyIndex).ToArray();
      var uses = EdgeUses();
      flip = new bool[m_faces.Count];
      var seen = new bool[m_faces.Count];
      bool Forward(int fi, (int, int) edge)
      {
        var idx = m_faces[fi].Indices();
        for (int k = 0; k < idx.Length; k++)
          if (topo[idx[k]] == edge.Item1 && topo[idx[(k + 1) % idx.Length]] == edge.Item2) return true;
        return false;
      }
      int minority = 0;
      for (int seed = 0; seed < m_faces.Count; seed++)
      {
        if (seen[seed] || !m_faces[seed].IsValid(m_vertices.Count)) continue;
        int flipped = 0, total = 0;
        var queue = new Queue<int>();
        queue.Enqueue(seed); seen[seed] = true;
        while (queue.Count > 0)
        {
          int fi = queue.Dequeue(); total++;
          if (flip[fi]) flipped++;
          var idx = m_faces[fi].Indices();
          for (int k = 0; k < idx.Length; k++)
          {
            int a = topo[idx[k]], b = topo[idx[(k + 1) % idx.Length]];
            var key = a < b ? (a, b) : (b, a);
            if (!uses.TryGetValue(key, out var faces) || faces.Count != 2) continue;
            int other = faces[0] == fi ? faces[1] : faces[0];
            if (other == fi || seen[other] || !m_faces[other].IsValid(m_vertices.Count)) continue;
            // Neighbours agree when they run along the shared edge in opposite directions.
            bool same = Forward(fi, key) == Forward(other, key);
            flip[other] = flip[fi] ^ same;
            seen[other] = true;
            queue.Enqueue(other);
          }
        }
        minority += Math.Min(flipped, total - flipped);
      }
      return minority;
    }

    /// <summary>Turns the faces that run against most of their piece.</summary>
    bool UnifyFaceOrientation()
    {
      if (m_faces.Count == 0) return false;
      FaceOrientation(out var flip);
      var topo = Enumerable.Range(0, m_vertices.Count).Select(TopologyIndex).ToArray();
      // Group the faces by piece again to turn the smaller group of each.
      var pieceOf = new int[m_faces.Count];
      var parent = Enumerable.Range(0, m_faces.Count).ToArray();
      int Find(int x) { while (parent[x] != x) x = parent[x] = parent[parent[x]]; return x; }
      foreach (var faces in EdgeUses().Values.Where(v => v.Count == 2)) parent[Find(faces[0])] = Find(faces[1]);
      foreach (var piece in Enumerable.Range(0, m_faces.Count).GroupBy(Find))
      {
        var list = piece.ToList();
        bool turnFlipped = list.Count(i => flip[i]) * 2 <= list.Count;
        foreach (var fi in list)
          if (flip[fi] == turnFlipped) m_faces[fi] = m_faces[fi].Flip();
      }
      if (m_normals.Count > 0) Normals.ComputeNormals();
      if (m_face_normals.Count > 0) FaceNormals.ComputeFaceNormals();
      return true;
    }

    /// <summary>Takes out the faces past the first two on each edge used by more than two faces
    /// (selective: only as few as it takes); returns them as a mesh, or null when there were none.</summary>
    public Mesh ExtractNonManifoldEdges(bool selective)
    {
      var remove = new HashSet<int>();
      foreach (var faces in EdgeUses().Values.Where(v => v.Count > 2))
      {
        var left = faces.Where(f => !remove.Contains(f)).ToList();
        if (selective && left.Count <= 2) continue;
        foreach (var f in left.Skip(selective ? 2 : 0)) remove.Add(f);
      }
      if (remove.Count == 0) return null;
      var extracted = new Mesh { m_vertices = new List<Point3d>(m_vertices), m_faces = remove.OrderBy(i => i).Select(i => m_faces[i]).ToList() };
      extracted.Compact();
      Faces.DeleteFaces(remove, true);
      return extracted;
    }

    int SelfIntersectingPairs(int[] topo)
    {
      var tris = new List<(int face, Point3d a, Point3d b, Point3d c, int[] verts)>();
      for (int fi = 0; fi < m_faces.Count; fi++)
      {
        var f = m_faces[fi];
        if (!f.IsValid(m_vertices.Count)) continue;
        var verts = f.Indices().Select(i => topo[i]).ToArray();
        tris.Add((fi, m_vertices[f.A], m_vertices[f.B], m_vertices[f.C], verts));
        if (f.IsQuad) tris.Add((fi, m_vertices[f.A], m_vertices[f.C], m_vertices[f.D], verts));
      }
      var pairs = new HashSet<(int, int)>();
      for (int i = 0; i < tris.Count; i++)
        for (int j = i + 1; j < tris.Count; j++)
        {
          var s = tris[i]; var t = tris[j];
          if (s.face == t.face || s.verts.Intersect(t.verts).Any()) continue;
          if (EdgesCross(s.a, s.b, s.c, t.a, t.b, t.c) || EdgesCross(t.a, t.b, t.c, s.a, s.b, s.c))
            pairs.Add(s.face < t.face ? (s.face, t.face) : (t.face, s.face));
        }
      return pairs.Count;
    }

    /// <summary>True when an edge of triangle (a, b, c) passes through triangle (p, q, r).</summary>
    static bool EdgesCross(Point3d a, Point3d b, Point3d c, Point3d p, Point3d q, Point3d r)
    {
      foreach (var (s, e) in new[] { (a, b), (b, c), (c, a) })
      {
        var d = e - s;
        var e1 = q - p; var e2 = r - p;
        var h = Vector3d.CrossProduct(d, e2);
        double det = e1 * h;
        if (Math.Abs(det) < 1e-14) continue;
        var sv = s - p;
        double u = sv * h / det;
        if (u < 0 || u > 1) continue;
        var qv = Vector3d.CrossProduct(sv, e1);
        double v = d * qv / det;
        if (v < 0 || u + v > 1) continue;
        double t = e2 * qv / det;
        if (t >= 0 && t <= 1) return true;
      }
      return false;
    }
  }
}
