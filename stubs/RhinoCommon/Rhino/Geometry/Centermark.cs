// Stand-in for the host's centre mark: a centre (the plane origin) and a radius.
using System;
using System.Collections.Generic;
using Rhino.DocObjects;

namespace Rhino.Geometry
{
  [Serializable]
  public class Centermark : Dimension
  {
    public Centermark() { }
    /// <summary>A centre mark at the point (brought onto the plane) with the radius.</summary>
    public Centermark(Plane plane, Point3d centerPoint, double radius)
    {
      var p = plane;
      p.Origin = p.ClosestPoint(centerPoint);
      Plane = p;
      Radius = radius;
    }

    /// <summary>A centre mark at the centre of curvature of the curve at t, with the radius of curvature.</summary>
    public Centermark(Plane plane, Curve curve, double t)
    {
      var k = curve.CurvatureAt(t);
      double length = k.Length;
      var p = plane;
      p.Origin = p.ClosestPoint(length > 0 ? curve.PointAt(t) + k / (length * length) : curve.PointAt(t));
      Plane = p;
      Radius = length > 0 ? 1.0 / length : double.PositiveInfinity;
    }

    public override AnnotationType AnnotationType => AnnotationType.CenterMark;
    public DocObjects.DimensionStyle.CenterMarkStyle CentermarkStyle { get { return DimensionStyle.CenterMarkType; } set { Override().CenterMarkType = value; } }
    public double CentermarkSize { get { return DimensionStyle.CentermarkSize; } set { Override().CentermarkSize = value; } }
    public double Radius { get; set; }
    public Point2d CenterPoint => Point2d.Origin;
    public override double NumericValue => Radius;
    public DocObjects.DimensionStyle.CenterMarkStyle MarkStyle => DimensionStyle.CenterMarkType;

    public static Centermark Create(DimensionStyle dimStyle, Plane plane, Point3d centerPoint, double radius)
    {
      var p = plane;
      p.Origin = p.ClosestPoint(centerPoint);
      var c = new Centermark { Plane = p, Radius = radius };
      if (dimStyle != null) c.DimensionStyleId = dimStyle.Id;
      return c;
    }
    internal override IEnumerable<Point3d> AnnotationPoints()
    {
      var p = Plane;
      yield return p.Origin;
      yield return p.PointAt(-Radius, -Radius);
      yield return p.PointAt(Radius, Radius);
    }
  }
}
