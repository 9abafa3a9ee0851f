/*
 * Computes the 2D convex hull of the selected points, projected onto XY, and adds two curves for
 * comparison. One is the hull curve returned by PolylineCurve.CreateConvexHull2d. The other is a
 * polyline rebuilt at z = 0 from the hull indices that the same call reports.
 */
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;

using System;
using System.Drawing;
using System.Linq;

using ON_DateTime = System.UInt64;



namespace Commands.Commands.Developer
{
  [CommandStyle(Style.ScriptRunner)]
  public class TestQuasarenConvexHull2D : Command
  {
    public override string EnglishName { get { return "TestQuasarenConvexHull2D"; } }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      var rc = RhinoGet.GetMultipleObjects("Select points", false, ObjectType.Point, out var objectReferences);
      if (rc != Result.Success)
        return Result.Failure;

      var points = objectReferences.Select(oref => oref.Point().Location);

      var points2D = points.Select(p => new Point2d(p.X, p.Y)).ToArray();
      var hull = PolylineCurve.CreateConvexHull2d(points2D, out int[] indices);
      if (hull == null)
        return Result.Failure;

      doc.Objects.AddCurve(hull);

      // Each index refers to points2D, so the polyline passes through the input points the hull
      // call reported, in the order it gave them.
      var plyl = new Polyline(indices.Select(i => new Point3d(points2D[i].X, points2D[i].Y, 0)));
      doc.Objects.AddCurve(plyl.ToPolylineCurve());
      doc.Views.Redraw();

      return Result.Success;
    }
  }
}
