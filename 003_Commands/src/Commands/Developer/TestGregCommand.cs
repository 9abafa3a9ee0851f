/*
 * Hidden command registered under the name TestHiddenLineSegments. It adds a box brep to the
 * document and computes a hidden-line drawing of it using a default ViewportInfo. Each visible
 * segment is added back as a curve, and a line is printed naming its silhouette type and its
 * source component. It finishes by reporting how many segments were added.
 */
using Rhino;
using Rhino.Commands;
using Rhino.Geometry;
using System.Linq;

namespace Commands.Commands.Developer
{
  [CommandStyle(Style.Hidden)]
  public class TestGregCommand : Command
  {
    public override string EnglishName
    {
      get { return "TestHiddenLineSegments"; }
    }

    protected override Result RunCommand(RhinoDoc doc, RunMode mode)
    {
      RhinoApp.WriteLine("Running TestHiddenLineSegments");
      // The plane's X axis is world Z and its Y axis is world Y, so its normal is world −X. The
      // box therefore spans Z 0..1, Y −1..3 and X −5..10 in world coordinates.
      var box = new Box(
          new Plane(Point3d.Origin, new Vector3d(0, 0, 1), new Vector3d(0, 1, 0)),
          new Interval(0, 1),
          new Interval(-1, 3),
          new Interval(-10, 5));
      var brep = Brep.CreateFromBox(box);
      doc.Objects.AddBrep(brep);

      var param = new HiddenLineDrawingParameters();
      // This tag is what SourceObject.Tag prints in the per-segment message.
      param.AddGeometry(brep, "Box1");
      param.SetViewport(new Rhino.DocObjects.ViewportInfo());
      var hld = HiddenLineDrawing.Compute(param, false);

      var bbox = hld.BoundingBox(false);

      // The counter goes up once per visible segment, and the final message reports that count.
      int visibleCurveCount = 0;
      foreach (var seg in hld.Segments)
      {
        var hldObjectCurve = seg.ParentCurve;
        var isValid = hldObjectCurve.IsValid;
        var isProjecting = hldObjectCurve.IsProjecting;
        var silhouetteType = hldObjectCurve.SilhouetteType;
        var segments = hldObjectCurve.Segments;

        if (seg.SegmentVisibility == HiddenLineDrawingSegment.Visibility.Visible)
        {
          visibleCurveCount += 1;
          doc.Objects.AddCurve(seg.CurveGeometry);
          var sb = new System.Text.StringBuilder();
          sb.AppendFormat("Segment {0} from Object {1} is a {2} from {3} {4}.", seg.Index, hldObjectCurve.SourceObject.Tag, hldObjectCurve.SilhouetteType.ToString(), hldObjectCurve.SourceObjectComponentIndex.ComponentIndexType.ToString(), hldObjectCurve.SourceObjectComponentIndex.Index.ToString());
          RhinoApp.WriteLine(sb.ToString());
        }
      }

      RhinoApp.WriteLine("{0} visible curves were added.", visibleCurveCount);

      doc.Views.Redraw();
      return Result.Success;
    }
  }
}
