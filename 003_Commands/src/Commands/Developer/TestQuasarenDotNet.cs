/*
 * Hidden Rhino command that asks for point objects, flattens them onto the XY plane, computes
 * their smallest enclosing circle within the model's absolute tolerance, adds that circle as a
 * curve, and marks each point reported as defining the circle with a text dot.
 */
using System.Collections.Generic;
using Rhino;
using Rhino.Commands;
using Rhino.DocObjects;
using Rhino.Geometry;
using Rhino.Input;
using Rhino.UI;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestQuasarenDotNet : Command
  {
    public override string EnglishName => "TestQuasarenDotNet";

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      //step1 collect points

      var rc = RhinoGet.GetMultipleObjects("Select points", false, ObjectType.Point, out ObjRef[] ors);
      if (rc != Result.Success)
      {
        return rc;
      }
      List<Point2d> pts = new List<Point2d>();
      foreach (var or in ors)
      {
        var p = or.Point();
        // Z is discarded, so points at different heights are treated as lying in one plane.
        pts.Add(new Point2d(p.Location.X, p.Location.Y));
      }

      //step2 calculate circle
      bool success = Circle.TrySmallestEnclosingCircle(pts, RhinoDoc.ActiveDoc.ModelAbsoluteTolerance, out Circle circle, out int[] enclosingpoint);
      // On failure the command ends before anything is added to the document.
      if(!success)
      {
        return Result.Failure;
      }
      //step3 draw the circle
      doc.Objects.Add(circle.ToNurbsCurve());

      //step4 mark the points
      foreach(int id in enclosingpoint)
      {
        // The returned values are indices into pts, which follows the selection order.
        Point2d pt = pts[id];
        // The dot sits at Z 0, not at the selected point's original height.
        TextDot textDot = new TextDot("", new Point3d(pt.X, pt.Y, 0));
        doc.Objects.Add(textDot);
      }
      //refresh the display
      doc.Views.Redraw();

      return Result.Success;
    }
  }

}
