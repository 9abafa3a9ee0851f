// Stand-in for the host's point getter of curve-shaped annotations (leaders): the points so far and the curve
// they make (degree 1 a polyline, 2 a curve through them), drawn as the next point moves.
using System.Collections.Generic;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Rhino.Input.Custom
{
  public class GetCurvePoint : GetPoint
  {
    readonly List<Point3d> m_points;

    public GetCurvePoint(RhinoDoc doc, DimensionStyle dimstyle, int degree, ref List<Point3d> points)
    {
      Document = doc;
      DimensionStyle = dimstyle;
      Degree = degree;
      m_points = points ?? (points = new List<Point3d>());
    }

    public RhinoDoc Document { get; }
    public DimensionStyle DimensionStyle { get; }
    public int Degree { get; }
    public System.Drawing.Color DynamicDrawColor { get; set; }

    /// <summary>The curve through the points so far and the point given.</summary>
    public Curve CurveThrough(Point3d next)
    {
      var points = new List<Point3d>(m_points) { next };
      if (points.Count < 2) return null;
      if (Degree < 2 || points.Count < 3) return new PolylineCurve(points);
      return Curve.CreateInterpolatedCurve(points, Degree);
    }

    protected override void OnDynamicDraw(GetPointDrawEventArgs e)
    {
      base.OnDynamicDraw(e);
      var curve = CurveThrough(e.CurrentPoint);
      if (curve != null) e.Display.DrawCurve(curve, DynamicDrawColor);
    }
  }
}
