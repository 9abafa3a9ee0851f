// Stand-in for the vertices of the host's boundary representation.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class BrepVertexList : IEnumerable<BrepVertex>
  {
    readonly Brep m_brep;
    readonly Point3d[] m_points;
    internal BrepVertexList(Brep brep) { m_brep = brep; m_points = brep.DuplicateVertices(); }
    public int Count => m_points.Length;
    public BrepVertex this[int index] => new BrepVertex(m_brep, index, m_points[index]);
    public IEnumerator<BrepVertex> GetEnumerator() { for (int i = 0; i < m_points.Length; i++) yield return this[i]; }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
