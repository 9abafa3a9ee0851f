// Stand-in for the host's radius/diameter dimension: centre, radius point and dimension line point.
using System;
using System.Collections.Generic;
using Rhino.DocObjects;

namespace Rhino.Geometry
{
  [Serializable]
  public class RadialDimension : Dimension
  {
    AnnotationType m_type = AnnotationType.Radius;

    public RadialDimension() { }

    public override AnnotationType AnnotationType => m_type;
    public bool IsDiameterDimension => m_type == AnnotationType.Diameter;
    /// <summary>Plane coordinates; the centre is the plane origin.</summary>
    public Point2d CenterPoint => Point2d.Origin;
    public Point2d RadiusPoint { get; set; }
    public Point2d DimlinePoint { get; set; }
    /// <summary>The bend of the leader: where the dimension line leaves the radial direction (no landing: the dimension line point).</summary>
    public Point2d KneePoint => DimlinePoint;
    public double Radius => Math.Sqrt(RadiusPoint.X * RadiusPoint.X + RadiusPoint.Y * RadiusPoint.Y);
    public override double NumericValue => IsDiameterDimension ? 2 * Radius : Radius;

    public static RadialDimension Create(DimensionStyle dimStyle, AnnotationType dimtype, Plane plane, Point3d centerpoint, Point3d radiuspoint, Point3d dimlinepoint)
    {
      var p = plane;
      p.Origin = p.ClosestPoint(centerpoint);
      p.ClosestParameter(radiuspoint, out double rx, out double ry);
      p.ClosestParameter(dimlinepoint, out double dx, out double dy);
      var dim = new RadialDimension { Plane = p, RadiusPoint = new Point2d(rx, ry), DimlinePoint = new Point2d(dx, dy) };
      dim.m_type = dimtype == AnnotationType.Diameter ? AnnotationType.Diameter : AnnotationType.Radius;
      if (dimStyle != null) dim.DimensionStyleId = dimStyle.Id;
      return dim;
    }
    public bool Get3dPoints(out Point3d centerpoint, out Point3d radiuspoint, out Point3d dimlinepoint, out Point3d kneepoint)
    {
      var p = Plane;
      centerpoint = p.Origin;
      radiuspoint = p.PointAt(RadiusPoint.X, RadiusPoint.Y);
      dimlinepoint = p.PointAt(DimlinePoint.X, DimlinePoint.Y);
      kneepoint = p.PointAt(KneePoint.X, KneePoint.Y);
      return true;
    }
    internal override IEnumerable<Point3d> AnnotationPoints()
    {
      Get3dPoints(out var c, out var r, out var d, out _);
      return new[] { c, r, d };
    }
  }
}
