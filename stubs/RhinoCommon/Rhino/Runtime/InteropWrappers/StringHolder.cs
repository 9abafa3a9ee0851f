// Stand-in for the host's native string holder (older form of StringWrapper).
using System;

namespace Rhino.Runtime.InteropWrappers
{
  /// <summary>
  /// Each method passes straight to StringWrapper: the static one to its static method, the rest to
  /// the instance the holder owns.
  /// </summary>
  public class StringHolder : IDisposable
  {
    readonly StringWrapper m_wrapper = new StringWrapper();
    public StringHolder() { }
    public IntPtr ConstPointer() { return m_wrapper.ConstPointer; }
    public IntPtr NonConstPointer() { return m_wrapper.NonConstPointer; }
    public static string GetString(IntPtr pStringHolder) { return StringWrapper.GetStringFromPointer(pStringHolder); }
    public override string ToString() { return m_wrapper.ToString(); }
    public void Dispose() { m_wrapper.Dispose(); }
  }
}
