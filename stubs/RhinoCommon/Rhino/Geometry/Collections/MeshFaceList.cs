// Stand-in for the host's mesh face list.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry.Collections
{
  public class MeshFaceList : IEnumerable<MeshFace>
  {
    readonly Mesh m_mesh;
    internal MeshFaceList(Mesh mesh) { m_mesh = mesh; }
    public int Count => m_mesh.m_faces.Count;
    public int QuadCount => m_mesh.m_faces.Count(f => f.IsQuad);
    public int TriangleCount => m_mesh.m_faces.Count(f => f.IsTriangle);
    public MeshFace this[int index] { get { return m_mesh.m_faces[index]; } set { m_mesh.m_faces[index] = value; } }
    public MeshFace GetFace(int index) { return m_mesh.m_faces[index]; }
    public bool SetFace(int index, MeshFace face) { m_mesh.m_faces[index] = face; return true; }
    public bool SetFace(int index, int a, int b, int c) { return SetFace(index, new MeshFace(a, b, c)); }
    public bool SetFace(int index, int a, int b, int c, int d) { return SetFace(index, new MeshFace(a, b, c, d)); }
    public int AddFace(MeshFace face) { m_mesh.m_faces.Add(face); return Count - 1; }
    public int AddFace(int a, int b, int c) { return AddFace(new MeshFace(a, b, c)); }
    public int AddFace(int a, int b, int c, int d) { return AddFace(new MeshFace(a, b, c, d)); }
    public int[] AddFaces(IEnumerable<MeshFace> faces) { return faces.Select(AddFace).ToArray(); }
    public void RemoveAt(int index) { m_mesh.m_faces.RemoveAt(index); }
    public int DeleteFaces(IEnumerable<int> faceIndexes) { return DeleteFaces(faceIndexes, true); }
    public int DeleteFaces(IEnumerable<int> faceIndexes, bool compact)
    {
      var set = new HashSet<int>(faceIndexes.Where(i => i >= 0 && i < Count));
      m_mesh.m_faces = m_mesh.m_faces.Where((f, i) => !set.Contains(i)).ToList();
      m_mesh.m_face_normals.Clear();
      if (compact) m_mesh.Compact();
      return set.Count;
    }
    public void Clear() { m_mesh.m_faces.Clear(); }
    public int CullDegenerateFaces()
    {
      // Faces that are invalid or have zero area are simply dropped here, whereas RhinoCommon
      // first tries to repair degenerate faces by reordering their vertex indices and only culls
      // those it cannot fix.
      int n = Count;
      m_mesh.m_faces = m_mesh.m_faces.Where(f => f.IsValid(m_mesh.m_vertices.Count) && m_mesh.FaceArea(m_mesh.m_faces.IndexOf(f)) > 0).ToList();
      return n - Count;
    }
    /// <summary>Takes out each face that repeats an earlier one (same vertex locations) and returns them as a mesh, or null when none.</summary>
    public Mesh ExtractDuplicateFaces()
    {
      var seen = new HashSet<string>();
      var dups = new List<int>();
      for (int fi = 0; fi < Count; fi++)
        if (!seen.Add(string.Join(",", m_mesh.m_faces[fi].Indices().Select(m_mesh.TopologyIndex).Distinct().OrderBy(i => i)))) dups.Add(fi);
      if (dups.Count == 0) return null;
      var extracted = new Mesh { m_vertices = new List<Point3d>(m_mesh.m_vertices), m_faces = dups.Select(i => m_mesh.m_faces[i]).ToList() };
      extracted.Compact();
      DeleteFaces(dups, false);
      return extracted;
    }
    public bool ConvertQuadsToTriangles()
    {
      bool any = false;
      var list = new List<MeshFace>();
      foreach (var f in m_mesh.m_faces)
        if (f.IsQuad) { list.Add(new MeshFace(f.A, f.B, f.C)); list.Add(new MeshFace(f.A, f.C, f.D)); any = true; }
        else list.Add(f);
      m_mesh.m_faces = list;
      return any;
    }
    /// <summary>Joins pairs of triangles sharing an edge into quads when they lie in one plane within the angle.</summary>
    public bool ConvertTrianglesToQuads(double angleToleranceRadians, double minimumDiagonalLengthRatio)
    {
      // The minimumDiagonalLengthRatio argument is never read in this stub, so only the angle
      // between the two triangles' normals decides a join; RhinoCommon also uses that ratio to
      // limit how unequal the diagonals of a new quad may be.
      bool any = false;
      var faces = m_mesh.m_faces;
      var used = new bool[faces.Count];
      var list = new List<MeshFace>();
      for (int i = 0; i < faces.Count; i++)
      {
        if (used[i]) continue;
        var f = faces[i];
        if (f.IsTriangle)
        {
          for (int j = i + 1; j < faces.Count; j++)
          {
            if (used[j] || !faces[j].IsTriangle) continue;
            var q = JoinTriangles(f, faces[j]);
            if (q == null) continue;
            var n1 = Brep.PolygonNormal(m_mesh.FacePoints(i)); var n2 = Brep.PolygonNormal(m_mesh.FacePoints(j));
            if (Vector3d.VectorAngle(n1, n2) > angleToleranceRadians) continue;
            list.Add(q.Value); used[i] = used[j] = true; any = true;
            break;
          }
        }
        if (!used[i]) { list.Add(f); used[i] = true; }
      }
      m_mesh.m_faces = list;
      return any;
    }
    static MeshFace? JoinTriangles(MeshFace a, MeshFace b)
    {
      var ia = a.Indices(); var ib = b.Indices();
      for (int k = 0; k < 3; k++)
      {
        int p = ia[k], q = ia[(k + 1) % 3], r = ia[(k + 2) % 3];
        for (int m = 0; m < 3; m++)
          if (ib[m] == q && ib[(m + 1) % 3] == p)
            return new MeshFace(p, ib[(m + 2) % 3], q, r);
      }
      return null;
    }
    public Point3d GetFaceCenter(int faceIndex)
    {
      var pts = m_mesh.FacePoints(faceIndex);
      var c = new Point3d();
      foreach (var p in pts) c += p;
      return c / pts.Length;
    }
    public bool GetFaceVertices(int faceIndex, out Point3f a, out Point3f b, out Point3f c, out Point3f d)
    {
      var f = m_mesh.m_faces[faceIndex];
      a = (Point3f)m_mesh.m_vertices[f.A]; b = (Point3f)m_mesh.m_vertices[f.B]; c = (Point3f)m_mesh.m_vertices[f.C]; d = (Point3f)m_mesh.m_vertices[f.D];
      return true;
    }
    /// <summary>Longest edge over shortest altitude-like measure: longest over shortest edge.</summary>
    public double GetFaceAspectRatio(int index)
    {
      var p = m_mesh.FacePoints(index);
      double min = double.MaxValue, max = 0;
      for (int k = 0; k < p.Length; k++) { double l = p[k].DistanceTo(p[(k + 1) % p.Length]); min = Math.Min(min, l); max = Math.Max(max, l); }
      return min <= 0 ? double.PositiveInfinity : max / min;
    }
    public int[] ToIntArray(bool asTriangles)
    {
      var list = new List<int>();
      foreach (var f in m_mesh.m_faces)
      {
        if (asTriangles && f.IsQuad) list.AddRange(new[] { f.A, f.B, f.C, f.A, f.C, f.D });
        else if (asTriangles) list.AddRange(new[] { f.A, f.B, f.C });
        else list.AddRange(new[] { f.A, f.B, f.C, f.D });
      }
      return list.ToArray();
    }
    public int[] GetConnectedFaces(int faceIndex)
    {
      var verts = new HashSet<int>(m_mesh.m_faces[faceIndex].Indices().Select(m_mesh.TopologyIndex));
      return Enumerable.Range(0, Count).Where(i => i != faceIndex && m_mesh.m_faces[i].Indices().Select(m_mesh.TopologyIndex).Count(verts.Contains) >= 2).ToArray();
    }
    public IEnumerator<MeshFace> GetEnumerator() { return m_mesh.m_faces.ToList().GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
