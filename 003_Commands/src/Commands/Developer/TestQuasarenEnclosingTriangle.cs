/*
 * Projects the selected points onto XY and asks Triangle3d.TrySmallestEnclosingTriangle for the
 * smallest triangle that encloses them, within model tolerance. The triangle is added as a
 * polyline. If no triangle is found, the command returns Failure and adds nothing.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;

using System.Collections.Generic;


namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestQuasarenEnclosingTriangle : Command
  {
    public override string EnglishName { get { return "TestQuasarenEnclosingTriangle"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var rc = RhinoGet.GetMultipleObjects("Select points", false, ObjectType.Point, out var objectReferences);
      if (rc != Result.Success)
        return rc;

      var list2dPoints = new List<Point2d>();

      foreach (var oref in objectReferences)
      {
        var point = oref.Point();
        // The Z coordinate is dropped.
        list2dPoints.Add(new Point2d(point.Location.X, point.Location.Y));
      }

      if (!Triangle3d.TrySmallestEnclosingTriangle(list2dPoints, doc.ModelAbsoluteTolerance, out var v))
      {
        return Result.Failure;
      }
      doc.Objects.AddPolyline(v.ToPolyline());


      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
