/*
 * Builds a 5-by-5 face mesh on the unit square and rotates it 0.2 radians about the Z axis through
 * the origin. It then calls the native affine vertex gradient with one scalar per vertex, that
 * vertex's X coordinate. The resulting points are copied into a managed array that is not used
 * further, and the command always returns Success.
 */
using Rhino;
using Rhino.Geometry;
using Rhino.Input;

using System;
using System.Linq;

namespace Commands.Commands.Developer
{
  [Rhino.Commands.CommandStyle(Rhino.Commands.Style.ScriptRunner)]
  public class TestQuasarenVertexGradient : Rhino.Commands.Command
  {
    public override string EnglishName => "TestQuasarenVertexGradient";

    protected override Rhino.Commands.Result RunCommand(RhinoDoc doc, Rhino.Commands.RunMode mode)
    {
      var msh = Mesh.CreateFromPlane(Plane.WorldXY,
        new Interval(0, 1), new Interval(0, 1), 5, 5);

      msh.Transform(Transform.Rotation(0.2, new Vector3d(0, 0, 1), new Point3d(0, 0, 0)));

      // Supplies one value per vertex, in vertex order, so the native side can pair each value
      // with its vertex.
      using (var dblArray = new Rhino.Runtime.InteropWrappers.SimpleArrayDouble(msh.Vertices.Select(x => (double)x.X)))
      {
        using (var point3dArray = new Rhino.Runtime.InteropWrappers.SimpleArrayPoint3d())
        {
          UnsafeNativeMethods.RHC_MeshAffineVertexGradient_R8SR11(
            Rhino.Runtime.Interop.NativeGeometryConstPointer(msh),
            dblArray.ConstPointer(), point3dArray.NonConstPointer());

          point3dArray.ToArray();
        }
      }

      // Keeps the managed mesh alive until the native call that used its pointer has finished.
      GC.KeepAlive(msh);

      return Rhino.Commands.Result.Success;
    }
  }
}
