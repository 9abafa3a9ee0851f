// Stand-in for the host's list of objects (and grips) a transform command works on.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Rhino.Collections
{
  public class TransformObjectList : IDisposable
  {
    readonly List<RhinoObject> m_objects = new List<RhinoObject>();
    readonly List<GripObject> m_grips = new List<GripObject>();

    public TransformObjectList() { }

    public int Count => m_objects.Count + m_grips.Count;

    /// <summary>Adds the picked objects of the getter (grips apart when allowed; others are skipped).</summary>
    public int AddObjects(Input.Custom.GetObject go, bool allowGrips)
    {
      int added = 0;
      for (int i = 0; i < go.ObjectCount; i++)
      {
        var obj = go.Object(i).Object();
        if (obj is GripObject grip) { if (allowGrips && !m_grips.Contains(grip)) { m_grips.Add(grip); added++; } }
        else if (obj != null && !m_objects.Contains(obj)) { m_objects.Add(obj); added++; }
      }
      return added;
    }

    public void Add(RhinoObject rhinoObject)
    {
      if (rhinoObject is GripObject grip) m_grips.Add(grip);
      else if (rhinoObject != null) m_objects.Add(rhinoObject);
    }

    public RhinoObject[] ObjectArray() { return m_objects.ToArray(); }
    public GripObject[] GripArray() { return m_grips.ToArray(); }
    /// <summary>The objects that own the grips in the list, each once.</summary>
    public RhinoObject[] GripOwnerArray() { return m_grips.Select(g => RhinoDoc.ActiveDoc?.Objects.FindId(g.OwnerId)).Where(o => o != null).Distinct().ToArray(); }

    /// <summary>The box round the objects and/or the grips.</summary>
    public BoundingBox GetBoundingBox(bool regularObjects, bool grips)
    {
      var box = BoundingBox.Empty;
      if (regularObjects) foreach (var o in m_objects) box.Union(o.Geometry.GetBoundingBox(true));
      if (grips) foreach (var g in m_grips) box.Union(g.CurrentLocation);
      return box;
    }

    public void Clear() { m_objects.Clear(); m_grips.Clear(); }
    public void Dispose() { }
  }
}
