// Stand-in for the trims of the host's boundary representation: one per segment of each face loop, face by face.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class BrepTrimList : IEnumerable<BrepTrim>
  {
    readonly Brep m_brep;
    internal BrepTrimList(Brep brep) { m_brep = brep; }
    public int Count { get { int n = 0; foreach (var f in m_brep.m_faces) n += f.Count; return n; } }
    public BrepTrim this[int index]
    {
      get
      {
        int start = 0;
        for (int f = 0; f < m_brep.m_faces.Count; f++)
        {
          int count = m_brep.m_faces[f].Count;
          if (index < start + count) return new BrepTrim(m_brep, index, f, index - start);
          start += count;
        }
        throw new System.IndexOutOfRangeException();
      }
    }
    public IEnumerator<BrepTrim> GetEnumerator() { for (int i = 0; i < Count; i++) yield return this[i]; }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
