// Stand-in for the host's named construction plane table, kept in memory.
using System;
using System.Collections;
using System.Collections.Generic;

namespace Rhino.DocObjects.Tables
{
  public sealed class NamedConstructionPlaneTable : IEnumerable<ConstructionPlane>
  {
    readonly RhinoDoc m_doc;
    readonly List<ConstructionPlane> m_planes = new List<ConstructionPlane>();
    internal NamedConstructionPlaneTable(RhinoDoc doc) { m_doc = doc; }

    public RhinoDoc Document => m_doc;
    public int Count => m_planes.Count;
    public ConstructionPlane this[int index] => index >= 0 && index < m_planes.Count ? m_planes[index] : null;
    public int Find(string name) { return m_planes.FindIndex(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)); }
    /// <summary>Adds the plane under the name, replacing a plane of the same name.</summary>
    public int Add(string name, Geometry.Plane plane)
    {
      // An empty name gives -1 in this stub, whereas RhinoCommon makes up a unique name and adds
      // the plane.
      if (string.IsNullOrEmpty(name) || !plane.IsValid) return -1;
      var cp = new ConstructionPlane { Name = name, Plane = plane };
      int existing = Find(name);
      if (existing >= 0) { m_planes[existing] = cp; return existing; }
      m_planes.Add(cp);
      return m_planes.Count - 1;
    }
    public int Add(ConstructionPlane cplane)
    {
      if (cplane == null) return -1;
      return Add(cplane.Name, cplane.Plane);
    }
    public bool Delete(int index) { if (index < 0 || index >= m_planes.Count) return false; m_planes.RemoveAt(index); return true; }
    public bool Delete(string name) { return Delete(Find(name)); }
    public IEnumerator<ConstructionPlane> GetEnumerator() { return m_planes.GetEnumerator(); }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
