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

    /// <summary>A handle to the object, read back by the host's native calls.</summary>
    public static IntPtr RhinoObjectConstPointer(DocObjects.RhinoObject rhinoObject)
    {
      return rhinoObject == null ? IntPtr.Zero : GCHandle.ToIntPtr(GCHandle.Alloc(rhinoObject));
    }

    public static Display.ViewCaptureSettings ViewCaptureFromPointer(IntPtr ptr)
    {
      return ptr == IntPtr.Zero ? null : GCHandle.FromIntPtr(ptr).Target as Display.ViewCaptureSettings;
    }
  }
}
