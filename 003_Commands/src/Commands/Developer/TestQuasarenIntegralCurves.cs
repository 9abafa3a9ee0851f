/*
 * Traces integral curves of a managed vector field in native code. ExampleFunction is turned into
 * a function pointer and passed with two seed points and an empty native array of point arrays.
 * The native call fills that array with one point list per curve, and each list is added as a
 * polyline. The native arrays are freed after the polylines have been copied out.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Runtime.InteropWrappers;

using System;
using System.Linq;
using System.Runtime.InteropServices;

using ON_DateTime = System.UInt64;



namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestQuasarenIntegralCurves : Command
  {
    /// <summary>
    /// Writes (-y, x, 0) into o, a rotation field about the origin whose integral curves are
    /// circles; at (0.1, 0.1) the vector is (-0.1, 0.1, 0).
    /// </summary>
    public static int ExampleFunction(Point3d i, ref Vector3d o)
    {
      o.m_x = -1.0 * i.m_y;
      o.m_y = 1.0 * i.m_x;
      o.m_z = 0;
      return 0;
    }

    public override string EnglishName => "TestQuasarenIntegralCurves";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {

      Mesh.CreateFromPlane(Plane.WorldXY,
        new Interval(0, 1), new Interval(0, 1), 100, 100);


      // The delegate is held in a local so that GC.KeepAlive below can keep it alive while native
      // code calls through the pointer.
      ManagedVectorField cb = ExampleFunction;
      var cbPtr = System.Runtime.InteropServices.Marshal.GetFunctionPointerForDelegate(cb);

      var curvesPtr = UnsafeNativeMethods.ON_3dPointArrayArray_New(0);
      var seedPts = UnsafeNativeMethods.ON_3dPointArray_New(0);
      Point3d testPt1 = new Point3d(0.1, 0.1, 0);
      Point3d testPt2 = new Point3d(0.1, 0.3, 0);
      UnsafeNativeMethods.ON_3dPointArray_Append(seedPts, ref testPt1);
      UnsafeNativeMethods.ON_3dPointArray_Append(seedPts, ref testPt2);

      int unchanged_state = 0;

      using (var simpleArray = new Rhino.Runtime.InteropWrappers.SimpleArrayInt())
      {
        // 64 zeros are passed as a read-only array to the native call.
        using (var simpleArray2 = new Rhino.Runtime.InteropWrappers.SimpleArrayDouble(Enumerable.Range(0, 64).Select(i => 0.0)))
        {
          // Seeds are read from seedPts, and the traced curves are written into curvesPtr.
          UnsafeNativeMethods.RHC_GH2_IntegralCurves_R8SR11(
            simpleArray2.ConstPointer(), cbPtr, IntPtr.Zero, 0, ref unchanged_state,
            curvesPtr, seedPts, 0.01, 0.01, 1.0, 30, simpleArray.NonConstPointer(), 0.000001, 0.000001, false);
          simpleArray.ToArray();
        }
        GC.KeepAlive(cb);
      }

      // Counts curves, not points: one entry per traced curve.
      int numPoints = UnsafeNativeMethods.ON_3dPointArrayArray_Count(curvesPtr);

      for (int i = 0; i < numPoints; i++)
      {
        // Each array is sized by its curve's point count before being filled.
        var ptArr = new Point3d[UnsafeNativeMethods.ON_3dPointArrayArray_PointCountAt(curvesPtr, i)];
        UnsafeNativeMethods.ON_3dPointArrayArray_PolylineAt(curvesPtr, i, ptArr);
        doc.Objects.AddPolyline(ptArr);
      }

      // The native arrays are freed only after every polyline has been copied into a managed array
      // and added.
      UnsafeNativeMethods.ON_3dPointArrayArray_DeleteListAndContent(curvesPtr);
      UnsafeNativeMethods.ON_3dPointArray_Delete(seedPts);

      doc.Views.Redraw();

      return Result.Success;
    }
  }
}
