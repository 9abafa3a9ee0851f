// Stand-in for the vertices of the host's boundary representation.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class BrepVertexList : IEnumerable<Point>
  {
    readonly Point3d[] m_points;
    internal BrepVertexList(Brep brep) { m_points = brep.DuplicateVertices(); }
    public int Count => m_points.Length;
    public Point this[int index] => new Point(m_points[index]);
    public IEnumerator<Point> GetEnumerator() { foreach (var p in m_points) yield return new Point(p); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
