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

    public static IntPtr NativeNonConstPointer(Display.DisplayPipeline pipeline)
    {
      return pipeline == null ? IntPtr.Zero : GCHandle.ToIntPtr(GCHandle.Alloc(pipeline));
    }

    /// <summary>A handle to the object, read back by the host's native calls.</summary>
    public static IntPtr RhinoObjectConstPointer(DocObjects.RhinoObject rhinoObject)
    {
      return rhinoObject == null ? IntPtr.Zero : GCHandle.ToIntPtr(GCHandle.Alloc(rhinoObject));
    }

    /// <summary>The older API's curve (RMA.OpenNURBS.OnCurve) over a copy of the curve, typed as object as this assembly does not reference the older one.</summary>
    public static object ToOnCurve(Geometry.Curve source)
    {
      if (source == null) return null;
      var type = Type.GetType("RMA.OpenNURBS.OnCurve, Rhino_DotNET", true);
      return Activator.CreateInstance(type, source.DuplicateCurve());
    }

    /// <summary>A copy of the brep held by the older API's brep (RMA.OpenNURBS.OnBrep).</summary>
    public static Geometry.Brep FromOnBrep(object source)
    {
      var brep = source?.GetType().GetMethod("ToGeometryBase")?.Invoke(source, null) as Geometry.Brep;
      return brep?.DuplicateBrep();
    }

    /// <summary>The geometry a native pointer (a handle from the host's native calls) stands for; the handle is released.</summary>
    public static Geometry.GeometryBase CreateFromNativePointer(IntPtr pGeometry)
    {
      if (pGeometry == IntPtr.Zero) return null;
      var handle = GCHandle.FromIntPtr(pGeometry);
      var geometry = handle.Target as Geometry.GeometryBase;
      handle.Free();
      return geometry;
    }

    /// <summary>A handle to the geometry, read back by the host's native calls.</summary>
    public static IntPtr NativeGeometryConstPointer(Geometry.GeometryBase geometry)
    {
      return geometry == null ? IntPtr.Zero : GCHandle.ToIntPtr(GCHandle.Alloc(geometry));
    }

    public static Display.ViewCaptureSettings ViewCaptureFromPointer(IntPtr ptr)
    {
      return ptr == IntPtr.Zero ? null : GCHandle.FromIntPtr(ptr).Target as Display.ViewCaptureSettings;
    }
  }
}
