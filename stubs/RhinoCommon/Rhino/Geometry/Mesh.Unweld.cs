// Stand-in for the host's mesh unwelding: a vertex is split between the faces around it that meet at a crease.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  public partial class Mesh
  {
    /// <summary>Gives the faces on either side of an edge their own vertices where the angle between their normals is
    /// not below the tolerance (so 0 splits every edge); with modifyNormals the vertex normals are computed again,
    /// else each new vertex keeps its old normal.</summary>
    public void Unweld(double angleToleranceRadians, bool modifyNormals)
    {
      if (m_faces.Count == 0) return;
      FaceNormals.ComputeFaceNormals();
      bool normals = m_normals.Count == m_vertices.Count, colors = m_colors.Count == m_vertices.Count, tcs = m_tcs.Count == m_vertices.Count;
      var corners = new List<int>[m_vertices.Count];
      for (int fi = 0; fi < m_faces.Count; fi++)
        foreach (var v in m_faces[fi].Indices().Distinct())
          (corners[v] ?? (corners[v] = new List<int>())).Add(fi);

      var faces = m_faces.Select(f => f.Indices()).ToList();
      int vertexCount = m_vertices.Count;
      for (int v = 0; v < vertexCount; v++)
      {
        var around = corners[v];
        if (around == null || around.Count < 2) continue;
        // faces around the vertex joined through a shared edge at a smaller angle stay on one vertex
        var group = around.ToDictionary(f => f, f => f);
        int Find(int f) { while (group[f] != f) f = group[f]; return f; }
        for (int i = 0; i < around.Count; i++)
          for (int j = i + 1; j < around.Count; j++)
          {
            int f = around[i], g = around[j];
            if (!SharesEdgeAt(m_faces[f], m_faces[g], v)) continue;
            if (Vector3d.VectorAngle(new Vector3d(m_face_normals[f]), new Vector3d(m_face_normals[g])) < angleToleranceRadians)
              group[Find(f)] = Find(g);
          }
        var roots = around.Select(Find).Distinct().ToList();
        for (int r = 1; r < roots.Count; r++)
        {
          int added = m_vertices.Count;
          m_vertices.Add(m_vertices[v]);
          if (normals) m_normals.Add(m_normals[v]);
          if (colors) m_colors.Add(m_colors[v]);
          if (tcs) m_tcs.Add(m_tcs[v]);
          foreach (var f in around.Where(f => Find(f) == roots[r]))
            for (int k = 0; k < faces[f].Length; k++)
              if (faces[f][k] == v) faces[f][k] = added;
        }
      }
      m_faces = faces.Select(f => f.Length == 3 ? new MeshFace(f[0], f[1], f[2]) : new MeshFace(f[0], f[1], f[2], f[3])).ToList();
      if (modifyNormals || (m_normals.Count > 0 && !normals)) Normals.ComputeNormals();
    }

    /// <summary>Whether the two faces share an edge that ends at the vertex.</summary>
    static bool SharesEdgeAt(MeshFace a, MeshFace b, int vertex)
    {
      IEnumerable<int> Neighbours(MeshFace f)
      {
        var idx = f.Indices();
        for (int k = 0; k < idx.Length; k++)
          if (idx[k] == vertex) { yield return idx[(k + 1) % idx.Length]; yield return idx[(k + idx.Length - 1) % idx.Length]; }
      }
      return Neighbours(a).Intersect(Neighbours(b)).Any(w => w != vertex);
    }
  }
}
