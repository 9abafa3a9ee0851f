// Stand-in for the host's native point array: a managed list behind a handle.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Rhino.Runtime.InteropWrappers
{
  public class SimpleArrayPoint3d : IDisposable
  {
    internal readonly List<Geometry.Point3d> m_items = new List<Geometry.Point3d>();
    GCHandle m_handle;
    public SimpleArrayPoint3d() { m_handle = GCHandle.Alloc(this); }
    public SimpleArrayPoint3d(IEnumerable<Geometry.Point3d> values) : this() { if (values != null) m_items.AddRange(values); }
    public int Count => m_items.Count;
    public IntPtr ConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public IntPtr NonConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public Geometry.Point3d[] ToArray() { return m_items.ToArray(); }
    internal static SimpleArrayPoint3d FromPointer(IntPtr p) { return p == IntPtr.Zero ? null : GCHandle.FromIntPtr(p).Target as SimpleArrayPoint3d; }
    /// <summary>
    /// Dispose only frees the handle; unlike RhinoCommon, no native array is deleted, and the
    /// points stay.
    /// </summary>
    public void Dispose() { if (m_handle.IsAllocated) m_handle.Free(); }
  }
}
