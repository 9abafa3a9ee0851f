// Stand-in for the host's mesh n-gon: a polygon of the mesh made of several of its faces, with its boundary vertices in order.
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry
{
  [System.Serializable]
  public class MeshNgon
  {
    uint[] m_vertices, m_faces;

    public static MeshNgon Create(IList<int> meshVertexIndexList, IList<int> meshFaceIndexList)
    {
      if (meshVertexIndexList == null || meshFaceIndexList == null || meshVertexIndexList.Count < 3 || meshFaceIndexList.Count < 1) return null;
      return new MeshNgon { m_vertices = meshVertexIndexList.Select(i => (uint)i).ToArray(), m_faces = meshFaceIndexList.Select(i => (uint)i).ToArray() };
    }
    public int BoundaryVertexCount => m_vertices.Length;
    public int FaceCount => m_faces.Length;
    public uint[] BoundaryVertexIndexList() { return (uint[])m_vertices.Clone(); }
    public uint[] FaceIndexList() { return (uint[])m_faces.Clone(); }
    internal MeshNgon Remapped(System.Func<int, int> vertexMap) { return new MeshNgon { m_vertices = m_vertices.Select(v => (uint)vertexMap((int)v)).ToArray(), m_faces = m_faces }; }
  }
}
