// Stand-in for the host's spatial search tree: it keeps the inserted boxes with their ids.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  public class RTree : IDisposable
  {
    readonly List<(BoundingBox box, int id)> m_items = new List<(BoundingBox, int)>();
    public RTree() { }
    public int Count => m_items.Count;
    public bool Insert(Point3d point, int elementId) { return Insert(new BoundingBox(point, point), elementId); }
    public bool Insert(BoundingBox box, int elementId) { if (!box.IsValid) return false; m_items.Add((box, elementId)); return true; }
    public void Dispose() { }
  }
}
