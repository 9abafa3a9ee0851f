// Stand-in for the CAD host's interop helpers: a "native pointer" here is a handle to the managed
// object it stands for.
using System;
using System.Runtime.InteropServices;

namespace Rhino.Runtime
{
  public static class Interop
  {
    public static IntPtr NativeNonConstPointer(Display.ViewCaptureSettings settings)
    {
      return settings == null ? IntPtr.Zero : GCHandle.ToIntPtr(GCHandle.Alloc(settings));
    }

    public static Display.ViewCaptureSettings ViewCaptureFromPointer(IntPtr ptr)
    {
      return ptr == IntPtr.Zero ? null : GCHandle.FromIntPtr(ptr).Target as Display.ViewCaptureSettings;
    }
  }
}
