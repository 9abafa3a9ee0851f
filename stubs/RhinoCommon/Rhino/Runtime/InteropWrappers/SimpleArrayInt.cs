// Stand-in for the host's native int array: a managed list behind a handle.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Rhino.Runtime.InteropWrappers
{
  public class SimpleArrayInt : IDisposable
  {
    internal readonly List<int> m_items = new List<int>();
    GCHandle m_handle;
    public SimpleArrayInt() { m_handle = GCHandle.Alloc(this); }
    public SimpleArrayInt(IEnumerable<int> values) : this() { if (values != null) m_items.AddRange(values); }
    public int Count => m_items.Count;
    public IntPtr ConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public IntPtr NonConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public int[] ToArray() { return m_items.ToArray(); }
    internal static SimpleArrayInt FromPointer(IntPtr p) { return p == IntPtr.Zero ? null : GCHandle.FromIntPtr(p).Target as SimpleArrayInt; }
    /// <summary>
    /// Dispose only frees the handle; unlike RhinoCommon, no native array is deleted, and the
    /// values stay.
    /// </summary>
    public void Dispose() { if (m_handle.IsAllocated) m_handle.Free(); }
  }
}
