// Stand-in for the host's mesh vertex list.
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry.Collections
{
  public class MeshVertexList : IEnumerable<Point3f>
  {
    readonly Mesh m_mesh;
    internal MeshVertexList(Mesh mesh) { m_mesh = mesh; }
    public int Count => m_mesh.m_vertices.Count;
    /// <summary>Removes the vertices no face uses (with their normals, colours and texture coordinates); answers how many.</summary>
    public int CullUnused()
    {
      var m = m_mesh;
      int n = m.m_vertices.Count;
      var used = new bool[n];
      foreach (var f in m.m_faces) { used[f.A] = used[f.B] = used[f.C] = used[f.D] = true; }
      var map = new int[n];
      int next = 0;
      for (int i = 0; i < n; i++) map[i] = used[i] ? next++ : -1;
      if (next == n) return 0;
      System.Collections.Generic.List<T> Keep<T>(System.Collections.Generic.List<T> list)
      {
        if (list.Count != n) return list;
        var kept = new System.Collections.Generic.List<T>(next);
        for (int i = 0; i < n; i++) if (used[i]) kept.Add(list[i]);
        return kept;
      }
      m.m_vertices = Keep(m.m_vertices); m.m_normals = Keep(m.m_normals); m.m_colors = Keep(m.m_colors); m.m_tcs = Keep(m.m_tcs);
      for (int i = 0; i < m.m_faces.Count; i++)
      {
        var f = m.m_faces[i];
        m.m_faces[i] = new MeshFace(map[f.A], map[f.B], map[f.C], map[f.D]);
      }
      return n - next;
    }
    /// <summary>
    /// Setting this has no effect in this stub, which always keeps vertices as Point3d; in
    /// RhinoCommon it switches the list between single- and double-precision storage.
    /// </summary>
    public bool UseDoublePrecisionVertices { get; set; }
    public Point3f this[int index]
    {
      get { return (Point3f)m_mesh.m_vertices[index]; }
      set { m_mesh.m_vertices[index] = value; }
    }
    public Point3d Point3dAt(int index) { return m_mesh.m_vertices[index]; }
    public int Add(double x, double y, double z) { m_mesh.m_vertices.Add(new Point3d(x, y, z)); return Count - 1; }
    public int Add(float x, float y, float z) { return Add((double)x, y, z); }
    public int Add(Point3d vertex) { m_mesh.m_vertices.Add(vertex); return Count - 1; }
    public int Add(Point3f vertex) { return Add((Point3d)vertex); }
    public void AddVertices(IEnumerable<Point3d> vertices) { m_mesh.m_vertices.AddRange(vertices); }
    public bool SetVertex(int index, Point3d vertex) { m_mesh.m_vertices[index] = vertex; return true; }
    public bool SetVertex(int index, double x, double y, double z) { return SetVertex(index, new Point3d(x, y, z)); }
    public Point3d[] ToPoint3dArray() { return m_mesh.m_vertices.ToArray(); }
    public Point3f[] ToPoint3fArray() { return m_mesh.m_vertices.Select(p => (Point3f)p).ToArray(); }
    public float[] ToFloatArray() { return m_mesh.m_vertices.SelectMany(p => new[] { (float)p.X, (float)p.Y, (float)p.Z }).ToArray(); }
    public void Clear() { m_mesh.m_vertices.Clear(); }
    /// <summary>
    /// Both flags are ignored in this stub, which just calls Weld with an angle of π; RhinoCommon
    /// merges only vertices whose normals and other per-vertex data also match, unless these flags
    /// say to ignore them.
    /// </summary>
    public bool CombineIdentical(bool ignoreNormals, bool ignoreAdditional) { int n = Count; m_mesh.Weld(System.Math.PI); return Count < n; }
    public int[] GetConnectedVertices(int vertexIndex)
    {
      var set = new SortedSet<int>();
      foreach (var f in m_mesh.m_faces)
      {
        var idx = f.Indices();
        int k = System.Array.IndexOf(idx, vertexIndex);
        if (k < 0) continue;
        set.Add(idx[(k + 1) % idx.Length]); set.Add(idx[(k + idx.Length - 1) % idx.Length]);
      }
      return set.ToArray();
    }
    public int[] GetVertexFaces(int vertexIndex)
    {
      return Enumerable.Range(0, m_mesh.m_faces.Count).Where(i => m_mesh.m_faces[i].Indices().Contains(vertexIndex)).ToArray();
    }
    public IEnumerator<Point3f> GetEnumerator() { return m_mesh.m_vertices.Select(p => (Point3f)p).ToList().GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
