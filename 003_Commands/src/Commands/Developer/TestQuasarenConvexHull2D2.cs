/*
 * Passes the selected points, flattened to XY, to the native 2D mesher with no boundary, hole or
 * hard-edge pairs, so the mesh is built from the points alone. A zero pointer, a null result or an
 * invalid mesh ends the command with Failure. Otherwise the wrapped mesh is added and the views
 * redrawn.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.Runtime;
using Rhino.Runtime.InteropWrappers;

using System;
using System.Drawing;
using System.Linq;

using ON_DateTime = System.UInt64;


namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestQuasarenConvexHull2D2 : Command
  {
    public override string EnglishName { get { return "TestQuasarenConvexHull2D2"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var rc = RhinoGet.GetMultipleObjects("Select points", false, ObjectType.Point, out var objectReferences);
      if (rc != Result.Success)
        return Result.Failure;

      var points = objectReferences.Select(oref => oref.Point().Location).ToArray();

      // Each empty array comes with a count of 0; the two flags and the tolerance are the same as
      // in the polyline variant of this call.
      IntPtr ptr_mesh = UnsafeNativeMethods.RHC_GH2_Mesh2dPointsAndEdges_V01_R8SR11(
              points.Select(p => new Point2d(p)).ToArray(), points.Length,
              Array.Empty<IndexPair>(), 0,
              Array.Empty<IndexPair>(), 0,
              Array.Empty<IndexPair>(), 0,
              true, true, doc.ModelAbsoluteTolerance);

      if (ptr_mesh == IntPtr.Zero)
        return Result.Failure;

      var msh = GeometryBase.CreateGeometryHelper(ptr_mesh, null) as Mesh;
      if (msh == null || !msh.IsValid)
        return Result.Failure;

      doc.Objects.Add(msh);
      doc.Views.Redraw();

      return Result.Success;
    }
  }
}
