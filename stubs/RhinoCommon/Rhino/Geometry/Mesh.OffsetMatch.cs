// Stand-in for the host's polygon mesh (continued): offsets made solid, and naked edges of several meshes matched to each other.
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>
    /// The mesh moved along its vertex normals; made solid, the offset and the original (turned to face away
    /// from each other) are joined by walls along the naked edges.
    /// </summary>
    public Mesh Offset(double distance, bool solidify)
    {
      var offset = Offset(distance);
      if (!solidify) return offset;
      var result = DuplicateMesh();
      // The side the offset went to faces outward.
      if (distance > 0) result.Flip(true, true, true); else offset.Flip(true, true, true);
      int n = m_vertices.Count;
      var uses = EdgeUses();
      var topo = Enumerable.Range(0, n).Select(TopologyIndex).ToArray();
      result.Append(offset);
      foreach (var face in result.m_faces.Take(m_faces.Count).ToList())
      {
        var idx = face.Indices();
        for (int k = 0; k < idx.Length; k++)
        {
          int a = idx[k], b = idx[(k + 1) % idx.Length];
          var key = topo[a] < topo[b] ? (topo[a], topo[b]) : (topo[b], topo[a]);
          if (uses[key].Count == 1) result.m_faces.Add(new MeshFace(b, a, a + n, b + n));
        }
      }
      result.Normals.ComputeNormals();
      return result;
    }

    /// <summary>
    /// Copies of the meshes with the vertices on their naked edges moved onto the naked edges of the other meshes, where
    /// those lie within the distance: onto a naked vertex (matchVertices) or else the closest point of a naked edge
    /// (matchEdges). With rachet each mesh is matched to the meshes before it, as already matched, so the seams close one
    /// after another; without it each is matched to the others as given. averageVertices moves both matched vertices to
    /// their midpoint.
    /// </summary>
    public static Mesh[] MatchEdges(IEnumerable<Mesh> meshes, double distance, bool rachet, bool matchVertices, bool matchEdges, bool averageVertices)
    {
      var originals = meshes?.Where(m => m != null).ToList() ?? new List<Mesh>();
      var copies = originals.Select(m => m.DuplicateMesh()).ToList();
      for (int i = 0; i < copies.Count; i++)
      {
        var targets = Enumerable.Range(0, copies.Count).Where(j => j != i && (!rachet || j < i)).ToList();
        if (targets.Count == 0) continue;
        var mesh = copies[i];
        foreach (int v in mesh.NakedVertexIndices())
        {
          var p = mesh.m_vertices[v];
          Point3d best = Point3d.Unset; double bestDistance = distance;
          Mesh owner = null; int ownerVertex = -1;
          if (matchVertices)
            foreach (int j in targets)
            {
              var other = rachet ? copies[j] : originals[j];
              foreach (int w in other.NakedVertexIndices())
              {
                double d = other.m_vertices[w].DistanceTo(p);
                if (d <= bestDistance) { bestDistance = d; best = other.m_vertices[w]; owner = copies[j]; ownerVertex = w; }
              }
            }
          if (!best.IsValid && matchEdges)
            foreach (int j in targets)
            {
              var other = rachet ? copies[j] : originals[j];
              foreach (var (a, b) in other.NakedEdgeVertexPairs())
              {
                var q = new Line(other.m_vertices[a], other.m_vertices[b]).ClosestPoint(p, true);
                double d = q.DistanceTo(p);
                if (d <= bestDistance) { bestDistance = d; best = q; }
              }
            }
          if (!best.IsValid) continue;
          if (averageVertices && owner != null)
          {
            var mid = 0.5 * (best + p);
            mesh.m_vertices[v] = mid;
            owner.m_vertices[ownerVertex] = mid;
          }
          else mesh.m_vertices[v] = best;
        }
      }
      foreach (var m in copies) if (m.m_normals.Count > 0) m.Normals.ComputeNormals();
      return copies.ToArray();
    }

    // Vertex pairs of the face edges used by one face only.
    List<(int, int)> NakedEdgeVertexPairs()
    {
      var uses = EdgeUses();
      var topo = Enumerable.Range(0, m_vertices.Count).Select(TopologyIndex).ToArray();
      var pairs = new List<(int, int)>();
      foreach (var face in m_faces)
      {
        var idx = face.Indices();
        for (int k = 0; k < idx.Length; k++)
        {
          int a = idx[k], b = idx[(k + 1) % idx.Length];
          if (uses[topo[a] < topo[b] ? (topo[a], topo[b]) : (topo[b], topo[a])].Count == 1) pairs.Add((a, b));
        }
      }
      return pairs;
    }
    IEnumerable<int> NakedVertexIndices() { return NakedEdgeVertexPairs().SelectMany(p => new[] { p.Item1, p.Item2 }).Distinct(); }
  }
}
