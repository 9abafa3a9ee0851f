// Stand-in for the loops of a brep face.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class BrepLoopList : IEnumerable<BrepLoop>
  {
    readonly List<BrepLoop> m_loops;
    internal BrepLoopList(IEnumerable<BrepLoop> loops) { m_loops = new List<BrepLoop>(loops); }
    public int Count => m_loops.Count;
    public BrepLoop this[int index] => m_loops[index];
    public IEnumerator<BrepLoop> GetEnumerator() { return m_loops.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
