// Stand-in for the host's native array of pointers: a managed list behind a handle.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Rhino.Runtime.InteropWrappers
{
  public class SimpleArrayIntPtr : IDisposable
  {
    internal readonly List<IntPtr> m_items = new List<IntPtr>();
    GCHandle m_handle;
    public SimpleArrayIntPtr() { m_handle = GCHandle.Alloc(this); }
    public int Count => m_items.Count;
    public void Add(IntPtr value) { m_items.Add(value); }
    public IntPtr ConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public IntPtr NonConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public IntPtr[] ToArray() { return m_items.ToArray(); }
    internal static SimpleArrayIntPtr FromPointer(IntPtr p) { return p == IntPtr.Zero ? null : GCHandle.FromIntPtr(p).Target as SimpleArrayIntPtr; }
    /// <summary>
    /// Dispose only frees the handle; unlike RhinoCommon, no native array is deleted, and the
    /// pointers stay.
    /// </summary>
    public void Dispose() { if (m_handle.IsAllocated) m_handle.Free(); }
  }
}
