// Stand-in for the edges of the host's boundary representation.
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Rhino.Geometry.Collections
{
  public class BrepEdgeList : IEnumerable<BrepEdge>
  {
    readonly Brep m_brep;
    internal BrepEdgeList(Brep brep) { m_brep = brep; }
    /// <summary>
    /// Each access rebuilds the edges as straight lines, whereas the host's brep edges can be any
    /// curve.
    /// </summary>
    List<Line> Lines => m_brep.EdgeLines().ToList();
    public int Count => Lines.Count;
    public BrepEdge this[int index] => new BrepEdge(m_brep, index, Lines[index]);
    public IEnumerator<BrepEdge> GetEnumerator() { var lines = Lines; for (int i = 0; i < lines.Count; i++) yield return new BrepEdge(m_brep, i, lines[i]); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
