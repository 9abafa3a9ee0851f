// Stand-in for the helper library's list of objects to slice: geometry with the transform that places it.
using System;
using System.Collections.Generic;
using Rhino.Geometry;

namespace Common.RhinoEx
{
  public sealed class ClippingDrawingInputs : IDisposable
  {
    readonly List<(GeometryBase Geometry, Transform Xform)> m_records = new List<(GeometryBase, Transform)>();

    public int Count => m_records.Count;

    /// <summary>Adds a record: the index it got, or -1 when there is no geometry or the transform is not valid.</summary>
    public int Add(GeometryBase geometry, Transform xform)
    {
      if (geometry == null || !xform.IsValid) return -1;
      m_records.Add((geometry, xform));
      return m_records.Count - 1;
    }

    internal (GeometryBase Geometry, Transform Xform) this[int index] => m_records[index];

    public void Dispose() { m_records.Clear(); }
  }
}
