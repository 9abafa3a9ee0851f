// Stand-in for the host's mesh reduction: the mesh is triangulated and its shortest edges are
// collapsed, leaving locked vertices in place and turning no face over, until it has as many
// triangles as asked for.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>
    /// In this stub the threaded argument is ignored: the reduction always runs on the calling
    /// thread, checks the cancel token and reports progress. In RhinoCommon, threaded chooses
    /// whether the computation runs on a worker thread.
    /// </summary>
    public bool Reduce(ReduceMeshParameters parameters, bool threaded)
    {
      if (parameters == null || m_faces.Count == 0) return false;
      int target = Math.Max(1, parameters.DesiredPolygonCount);
      var topo = Enumerable.Range(0, m_vertices.Count).Select(TopologyIndex).ToArray();
      var pos = new List<Point3d>(m_vertices);
      var tags = parameters.FaceTags != null && parameters.FaceTags.Length == m_faces.Count ? parameters.FaceTags : null;
      var tris = new List<int[]>();
      var triTags = new List<int>();
      for (int fi = 0; fi < m_faces.Count; fi++)
      {
        var f = m_faces[fi];
        if (!f.IsValid(m_vertices.Count)) continue;
        tris.Add(new[] { topo[f.A], topo[f.B], topo[f.C] }); triTags.Add(tags?[fi] ?? fi);
        if (f.IsQuad) { tris.Add(new[] { topo[f.A], topo[f.C], topo[f.D] }); triTags.Add(tags?[fi] ?? fi); }
      }
      var locked = new HashSet<int>();
      foreach (var c in parameters.LockedComponents ?? new ComponentIndex[0])
        if ((c.ComponentIndexType == ComponentIndexType.MeshTopologyVertex || c.ComponentIndexType == ComponentIndexType.MeshVertex) && c.Index >= 0 && c.Index < topo.Length)
          locked.Add(topo[c.Index]);
      int start = tris.Count;
      Vector3d Normal(int[] t, int from, int to, Point3d at)
      {
        Point3d P(int v) => v == from ? at : pos[v];
        return Vector3d.CrossProduct(P(t[1]) - P(t[0]), P(t[2]) - P(t[0]));
      }
      Vector3d Unit(Vector3d v) { v.Unitize(); return v; }

      while (tris.Count > target)
      {
        if (parameters.CancelToken.IsCancellationRequested) return false;
        var edges = new Dictionary<(int, int), List<int>>();
        var around = new Dictionary<int, List<int>>();
        for (int ti = 0; ti < tris.Count; ti++)
          for (int k = 0; k < 3; k++)
          {
            int a = tris[ti][k], b = tris[ti][(k + 1) % 3];
            var key = a < b ? (a, b) : (b, a);
            if (!edges.TryGetValue(key, out var l)) edges[key] = l = new List<int>();
            l.Add(ti);
            if (!around.TryGetValue(a, out var r)) around[a] = r = new List<int>();
            r.Add(ti);
          }
        var boundary = new HashSet<int>(edges.Where(e => e.Value.Count != 2).SelectMany(e => new[] { e.Key.Item1, e.Key.Item2 }));
        // A boundary vertex may go only along a straight stretch of the outline, between its two outline neighbours.
        var outline = new Dictionary<int, List<int>>();
        foreach (var e in edges.Where(e => e.Value.Count == 1))
        {
          if (!outline.TryGetValue(e.Key.Item1, out var a)) outline[e.Key.Item1] = a = new List<int>();
          if (!outline.TryGetValue(e.Key.Item2, out var b)) outline[e.Key.Item2] = b = new List<int>();
          a.Add(e.Key.Item2); b.Add(e.Key.Item1);
        }
        bool Removable(int g)
        {
          if (!outline.TryGetValue(g, out var n) || n.Count != 2) return false;
          var d1 = pos[g] - pos[n[0]]; var d2 = pos[n[1]] - pos[g];
          return d1.Length > 0 && d2.Length > 0 && Vector3d.CrossProduct(d1, d2).Length <= 1e-9 * d1.Length * d2.Length && d1 * d2 > 0;
        }
        var touched = new HashSet<int>();
        var dead = new HashSet<int>();
        int count = tris.Count;
        foreach (var e in edges.OrderBy(e => pos[e.Key.Item1].DistanceTo(pos[e.Key.Item2])))
        {
          if (count <= target) break;
          int u = e.Key.Item1, v = e.Key.Item2;
          if (touched.Contains(u) || touched.Contains(v) || (locked.Contains(u) && locked.Contains(v))) continue;
          bool bu = boundary.Contains(u), bv = boundary.Contains(v), edgeOnBoundary = e.Value.Count == 1;
          if (e.Value.Count > 2 || (bu && bv && !edgeOnBoundary)) continue;
          // The vertex that stays (keep) and where it goes.
          int keep = u, gone = v;
          if (locked.Contains(v) || (!locked.Contains(u) && bv && !bu)) { keep = v; gone = u; }
          if (boundary.Contains(gone) && !(bu && bv)) continue;
          if (bu && bv)
          {
            // Along the outline: the end that is no corner goes to the other.
            if (!edgeOnBoundary) continue;
            if (!Removable(gone) || locked.Contains(gone)) { (keep, gone) = (gone, keep); if (!Removable(gone) || locked.Contains(gone)) continue; }
          }
          var faces = around[u].Concat(around[v]).Distinct().ToList();
          Point3d at;
          if (!parameters.AllowDistortion)
          {
            if (boundary.Contains(gone) && !(bu && bv) || locked.Contains(gone)) continue;
            var n0 = Unit(Normal(tris[faces[0]], -1, -1, Point3d.Origin));
            if (faces.Any(t => Unit(Normal(tris[t], -1, -1, Point3d.Origin)) * n0 < 1 - 1e-9)) continue;
            at = pos[keep];
          }
          else if (locked.Contains(keep) || boundary.Contains(keep)) at = pos[keep];
          else at = (pos[u] + pos[v]) / 2;
          // The vertices next to both ends must be those of the faces on the edge, or the collapse would pinch the mesh.
          var nu = new HashSet<int>(around[u].SelectMany(t => tris[t])); var nv = new HashSet<int>(around[v].SelectMany(t => tris[t]));
          nu.IntersectWith(nv); nu.Remove(u); nu.Remove(v);
          if (nu.Count != e.Value.Count) continue;
          // No face that stays may turn over or go flat.
          bool ok = true;
          foreach (var t in faces)
          {
            if (e.Value.Contains(t)) continue;
            var tri = tris[t].Select(x => x == gone ? keep : x).ToArray();
            var before = Normal(tris[t], -1, -1, Point3d.Origin);
            var after = Normal(tri, keep, keep, at);
            if (after.Length <= RhinoMath.ZeroTolerance || before * after <= 0) { ok = false; break; }
          }
          if (!ok) continue;
          pos[keep] = at;
          foreach (var t in faces)
          {
            for (int k = 0; k < 3; k++) if (tris[t][k] == gone) tris[t][k] = keep;
            if (e.Value.Contains(t)) { dead.Add(t); count--; }
          }
          foreach (var t in faces) foreach (var x in tris[t]) touched.Add(x);
        }
        if (dead.Count == 0) break;
        tris = tris.Where((t, i) => !dead.Contains(i)).ToList();
        triTags = triTags.Where((t, i) => !dead.Contains(i)).ToList();
        parameters.ProgressReporter?.Report(Math.Min(1.0, (start - tris.Count) / (double)Math.Max(1, start - target)));
      }
      if (tris.Count > target) return false;

      var map = new Dictionary<int, int>();
      var verts = new List<Point3d>();
      var faceList = new List<MeshFace>();
      int Map(int v) { if (!map.TryGetValue(v, out int i)) { map[v] = i = verts.Count; verts.Add(pos[v]); } return i; }
      foreach (var t in tris) faceList.Add(new MeshFace(Map(t[0]), Map(t[1]), Map(t[2])));
      bool hadNormals = m_normals.Count > 0;
      m_vertices = verts; m_faces = faceList;
      m_colors.Clear(); m_tcs.Clear(); m_ngons.Clear(); m_face_normals.Clear(); m_normals.Clear();
      if (hadNormals) Normals.ComputeNormals();
      if (tags != null) parameters.FaceTags = triTags.ToArray();
      return true;
    }
  }
}
