// Stand-in for the host's native Guid array: a managed list behind a handle.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Rhino.Runtime.InteropWrappers
{
  public class SimpleArrayGuid : IDisposable
  {
    internal readonly List<Guid> m_items = new List<Guid>();
    GCHandle m_handle;
    public SimpleArrayGuid() { m_handle = GCHandle.Alloc(this); }
    public SimpleArrayGuid(IEnumerable<Guid> values) : this() { if (values != null) m_items.AddRange(values); }
    public int Count => m_items.Count;
    public void Append(Guid value) { m_items.Add(value); }
    public Guid this[int index] => m_items[index];
    public IntPtr ConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public IntPtr NonConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public Guid[] ToArray() { return m_items.ToArray(); }
    internal static SimpleArrayGuid FromPointer(IntPtr p) { return p == IntPtr.Zero ? null : GCHandle.FromIntPtr(p).Target as SimpleArrayGuid; }
    /// <summary>
    /// Dispose only frees the handle; unlike RhinoCommon, no native array is deleted, and the Guids
    /// stay.
    /// </summary>
    public void Dispose() { if (m_handle.IsAllocated) m_handle.Free(); }
  }
}
