/*
 * Builds the 3D convex hull mesh of the selected points, under the command name
 * TestQuasarenConvexHull3D. It also draws one closed polyline for each index array the hull call
 * returns. Both the polylines and the mesh are added, so they can be compared in the viewport.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;

using System.Linq;


namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestQuasarenExtremalIndices : Command
  {
    public override string EnglishName { get { return "TestQuasarenConvexHull3D"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var rc = RhinoGet.GetMultipleObjects("Select points", false, ObjectType.Point, out var objectReferences);
      if (rc != Result.Success)
        return Result.Failure;

      var points = objectReferences.Select(oref => oref.Point().Location).ToArray();

      var hull = Mesh.CreateConvexHull3D(points, out var indices, doc.ModelAbsoluteTolerance, doc.ModelAngleToleranceRadians);
      if (hull == null)
        return Result.Failure;


      // Each indices[i] lists positions in points; the first is appended again to close the
      // outline, so {3,7,9} draws 3,7,9,3.
      for (int i = 0; i < indices.Length; i++)
      {
        var plyl = new Polyline();
        for (int j = 0; j < indices[i].Length; j++)
        {
          plyl.Add(points[indices[i][j]]);
        }
        plyl.Add(points[indices[i][0]]);
        doc.Objects.AddPolyline(plyl);
      }

      doc.Objects.AddMesh(hull);
      doc.Views.Redraw();

      return Result.Success;
    }
  }
}
