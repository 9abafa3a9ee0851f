// Stand-in for the host's native array of curves: a managed list behind a handle.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Rhino.Runtime.InteropWrappers
{
  public class SimpleArrayCurvePointer : IDisposable
  {
    internal readonly List<Geometry.Curve> m_items = new List<Geometry.Curve>();
    GCHandle m_handle;
    public SimpleArrayCurvePointer() { m_handle = GCHandle.Alloc(this); }
    public SimpleArrayCurvePointer(IEnumerable<Geometry.Curve> curves) : this() { if (curves != null) m_items.AddRange(curves); }
    public int Count => m_items.Count;
    public IntPtr ConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public IntPtr NonConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public Geometry.Curve[] ToNonConstArray() { return m_items.ToArray(); }
    internal static SimpleArrayCurvePointer FromPointer(IntPtr p) { return p == IntPtr.Zero ? null : GCHandle.FromIntPtr(p).Target as SimpleArrayCurvePointer; }
    /// <summary>
    /// Dispose only frees the handle; unlike RhinoCommon, no native array is deleted, and the
    /// curves stay listed.
    /// </summary>
    public void Dispose() { if (m_handle.IsAllocated) m_handle.Free(); }
  }
}
