// Stand-in for the texture coordinates of the host's mesh, one per vertex.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class MeshTextureCoordinateList : IEnumerable<Point2f>
  {
    readonly Mesh m_mesh;
    internal MeshTextureCoordinateList(Mesh mesh) { m_mesh = mesh; }
    public int Count => m_mesh.m_tcs.Count;
    public Point2f this[int index] { get { return m_mesh.m_tcs[index]; } set { m_mesh.m_tcs[index] = value; } }
    public int Add(float s, float t) { m_mesh.m_tcs.Add(new Point2f(s, t)); return Count - 1; }
    public int Add(double s, double t) { return Add((float)s, (float)t); }
    public int Add(Point2f tc) { m_mesh.m_tcs.Add(tc); return Count - 1; }
    /// <summary>Adds the point's X and Y as a texture coordinate.</summary>
    public int Add(Point3d tc) { return Add(tc.X, tc.Y); }
    public bool AddRange(IEnumerable<Point2f> textureCoordinates) { m_mesh.m_tcs.AddRange(textureCoordinates); return true; }
    public bool SetTextureCoordinate(int index, Point2f tc) { if (index < 0 || index >= Count) return false; m_mesh.m_tcs[index] = tc; return true; }
    public bool SetTextureCoordinate(int index, float s, float t) { return SetTextureCoordinate(index, new Point2f(s, t)); }
    public void Clear() { m_mesh.m_tcs.Clear(); }
    public Point2f[] ToFloatArray2() { return m_mesh.m_tcs.ToArray(); }
    public IEnumerator<Point2f> GetEnumerator() { return m_mesh.m_tcs.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
