// Stand-in for the faces of the host's subdivision object: the control net's faces.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class SubDFaceList : IEnumerable<SubDFace>
  {
    readonly SubD m_subd;
    internal SubDFaceList(SubD subd) { m_subd = subd; }
    public int Count => m_subd.m_net?.Faces.Count ?? 0;
    /// <summary>The face of the id (ids count from 1), or null.</summary>
    public SubDFace Find(uint id) { return id >= 1 && id <= Count ? new SubDFace(m_subd, (int)id - 1) : null; }
    public IEnumerator<SubDFace> GetEnumerator() { for (int i = 0; i < Count; i++) yield return new SubDFace(m_subd, i); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
