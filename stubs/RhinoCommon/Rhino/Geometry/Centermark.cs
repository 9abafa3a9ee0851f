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

    public override AnnotationType AnnotationType => AnnotationType.CenterMark;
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
