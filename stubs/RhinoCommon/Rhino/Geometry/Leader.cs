// Stand-in for the host's leader: a polyline of points in its plane with text at the end.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;

namespace Rhino.Geometry
{
  [Serializable]
  public class Leader : AnnotationBase
  {
    Point2d[] m_points = new Point2d[0];

    public Leader() { }

    public override AnnotationType AnnotationType => AnnotationType.Leader;
    public Point2d[] Points2D { get { return (Point2d[])m_points.Clone(); } set { m_points = value == null ? new Point2d[0] : (Point2d[])value.Clone(); } }
    public Point3d[] Points3D
    {
      get { var p = Plane; return m_points.Select(q => p.PointAt(q.X, q.Y)).ToArray(); }
      set { var p = Plane; m_points = (value ?? new Point3d[0]).Select(q => { p.ClosestParameter(q, out double x, out double y); return new Point2d(x, y); }).ToArray(); }
    }
    /// <summary>
    /// Always a straight polyline through the points, even when LeaderCurveStyle asks for a spline,
    /// where the host's leader curve follows that style; fewer than two points give null.
    /// </summary>
    public Curve Curve => m_points.Length < 2 ? null : new PolylineCurve(Points3D);
    public DocObjects.DimensionStyle.ArrowType LeaderArrowType { get { return DimensionStyle.LeaderArrowType; } }
    public bool LeaderHasLanding => DimensionStyle.LeaderHasLanding;
    public DocObjects.DimensionStyle.LeaderCurveStyle LeaderCurveStyle { get { return DimensionStyle.LeaderCurveType; } set { Override().LeaderCurveType = value; } }

    public static Leader Create(string text, Plane plane, DimensionStyle dimstyle, Point3d[] points)
    {
      var l = new Leader { Plane = plane, PlainText = text };
      l.Points3D = points;
      if (dimstyle != null) l.DimensionStyleId = dimstyle.Id;
      return l;
    }
    public static Leader CreateWithRichText(string richText, Plane plane, DimensionStyle dimstyle, Point3d[] points)
    {
      var l = Create(string.Empty, plane, dimstyle, points);
      l.RichText = richText;
      return l;
    }
    /// <summary>The leader line; text outlines need the font renderer and are not produced.</summary>
    public Curve[] Explode() { var c = Curve; return c == null ? new Curve[0] : new[] { c }; }
    internal override IEnumerable<Point3d> AnnotationPoints() { return Points3D; }
    internal override GeometryBase DuplicateShallowCopy() { var l = (Leader)base.DuplicateShallowCopy(); l.m_points = (Point2d[])m_points.Clone(); return l; }
  }
}
