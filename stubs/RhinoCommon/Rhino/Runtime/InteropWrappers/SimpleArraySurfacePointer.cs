// Stand-in for the host's native array of surfaces: a managed list behind a handle.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Rhino.Runtime.InteropWrappers
{
  public class SimpleArraySurfacePointer : IDisposable
  {
    internal readonly List<Geometry.Surface> m_items = new List<Geometry.Surface>();
    GCHandle m_handle;
    public SimpleArraySurfacePointer() { m_handle = GCHandle.Alloc(this); }
    public int Count => m_items.Count;
    /// <summary>
    /// asConst is ignored here; RhinoCommon uses it to choose the surface's const or non-const
    /// pointer.
    /// </summary>
    public void Add(Geometry.Surface surface, bool asConst) { m_items.Add(surface); }
    public IntPtr ConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public IntPtr NonConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public Geometry.Surface[] ToNonConstArray() { return m_items.ToArray(); }
    internal static SimpleArraySurfacePointer FromPointer(IntPtr p) { return p == IntPtr.Zero ? null : GCHandle.FromIntPtr(p).Target as SimpleArraySurfacePointer; }
    public void Dispose() { if (m_handle.IsAllocated) m_handle.Free(); }
  }
}
