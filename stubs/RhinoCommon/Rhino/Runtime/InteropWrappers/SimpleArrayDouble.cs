// Stand-in for the host's native double array: a managed list behind a handle.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Rhino.Runtime.InteropWrappers
{
  public class SimpleArrayDouble : IDisposable
  {
    internal readonly List<double> m_items = new List<double>();
    GCHandle m_handle;
    public SimpleArrayDouble() { m_handle = GCHandle.Alloc(this); }
    public SimpleArrayDouble(IEnumerable<double> values) : this() { if (values != null) m_items.AddRange(values); }
    public int Count => m_items.Count;
    public IntPtr ConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public IntPtr NonConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public double[] ToArray() { return m_items.ToArray(); }
    internal static SimpleArrayDouble FromPointer(IntPtr p) { return p == IntPtr.Zero ? null : GCHandle.FromIntPtr(p).Target as SimpleArrayDouble; }
    /// <summary>
    /// Dispose only frees the handle; unlike RhinoCommon, no native array is deleted, and the
    /// values stay.
    /// </summary>
    public void Dispose() { if (m_handle.IsAllocated) m_handle.Free(); }
  }
}
