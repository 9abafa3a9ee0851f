// Stand-in for the host's native string array: a managed list behind a handle.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Rhino.Runtime.InteropWrappers
{
  public class ClassArrayString : IDisposable
  {
    internal readonly List<string> m_items = new List<string>();
    GCHandle m_handle;
    public ClassArrayString() { m_handle = GCHandle.Alloc(this); }
    public int Count => m_items.Count;
    public void Add(string s) { m_items.Add(s); }
    public IntPtr ConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public IntPtr NonConstPointer() { return GCHandle.ToIntPtr(m_handle); }
    public string[] ToArray() { return m_items.ToArray(); }
    internal static ClassArrayString FromPointer(IntPtr p) { return p == IntPtr.Zero ? null : GCHandle.FromIntPtr(p).Target as ClassArrayString; }
    /// <summary>
    /// Dispose only frees the handle; unlike RhinoCommon, no native array is deleted, and the items
    /// stay.
    /// </summary>
    public void Dispose() { if (m_handle.IsAllocated) m_handle.Free(); }
  }
}
