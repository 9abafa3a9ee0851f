// Stand-in for the host's native string holder: here it holds a managed string behind a handle.
using System;
using System.Runtime.InteropServices;

namespace Rhino.Runtime.InteropWrappers
{
  public class StringWrapper : IDisposable
  {
    GCHandle m_handle;
    internal string m_value;
    public StringWrapper() : this(string.Empty) { }
    public StringWrapper(string s) { m_value = s ?? string.Empty; m_handle = GCHandle.Alloc(this); }
    public IntPtr NonConstPointer => GCHandle.ToIntPtr(m_handle);
    public IntPtr ConstPointer => NonConstPointer;
    public void SetString(string s) { m_value = s ?? string.Empty; }
    public static void SetStringOnPointer(IntPtr pStringHolder, string s)
    {
      if (pStringHolder == IntPtr.Zero) return;
      if (GCHandle.FromIntPtr(pStringHolder).Target is StringWrapper w) w.m_value = s ?? string.Empty;
    }
    public static string GetStringFromPointer(IntPtr pConstON_wString)
    {
      if (pConstON_wString == IntPtr.Zero) return null;
      return (GCHandle.FromIntPtr(pConstON_wString).Target as StringWrapper)?.m_value;
    }
    public override string ToString() { return m_value; }
    /// <summary>
    /// Dispose only frees the handle; unlike RhinoCommon, no native string is deleted, and ToString
    /// still gives the value.
    /// </summary>
    public void Dispose() { if (m_handle.IsAllocated) m_handle.Free(); }
  }
}
