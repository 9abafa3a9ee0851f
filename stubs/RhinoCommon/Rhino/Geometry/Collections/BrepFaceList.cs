// Stand-in for the faces of the host's boundary representation.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class BrepFaceList : IEnumerable<BrepFace>
  {
    readonly Brep m_brep;
    internal BrepFaceList(Brep brep) { m_brep = brep; }
    public int Count => m_brep.m_faces.Count;
    public BrepFace this[int index] => new BrepFace(m_brep, index);
    /// <summary>Faces are planar polygons here, which have no kinks: nothing to split.</summary>
    public bool SplitKinkyFaces() { return true; }
    /// <summary>Faces are polygons that already end at their edges: nothing to shrink.</summary>
    public bool ShrinkFaces() { return true; }
    public IEnumerator<BrepFace> GetEnumerator() { for (int i = 0; i < Count; i++) yield return this[i]; }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
