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
    public RadialDimension(AnnotationType dimtype, Plane plane, Point3d centerPoint, Point3d radiusPoint, Point3d dimLinePoint)
    {
      var d = Create(null, dimtype, plane, centerPoint, radiusPoint, dimLinePoint);
      m_type = d.m_type; Plane = d.Plane; RadiusPoint = d.RadiusPoint; DimlinePoint = d.DimlinePoint;
    }

    public override AnnotationType AnnotationType => m_type;
    public bool IsDiameterDimension => m_type == AnnotationType.Diameter;
    /// <summary>Plane coordinates; the centre is the plane origin unless set.</summary>
    public Point2d CenterPoint { get; set; } = Point2d.Origin;
    public Point2d RadiusPoint { get; set; }
    public Point2d DimlinePoint { get; set; }
    /// <summary>The bend of the leader: where the dimension line leaves the radial direction (no landing: the dimension line point).</summary>
    public Point2d KneePoint => DimlinePoint;
    public double Radius => RadiusPoint.DistanceTo(CenterPoint);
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
    /// <summary>Reshapes the dimension on the plane (its origin moved to the centre); false when the radius
    /// point lies on the centre or on the dimension line point.</summary>
    public bool AdjustFromPoints(Plane plane, Point3d centerpoint, Point3d radiuspoint, Point3d dimlinepoint, double rotationInPlane)
    {
      if (!plane.IsValid || centerpoint.DistanceTo(radiuspoint) <= RhinoMath.ZeroTolerance || radiuspoint.DistanceTo(dimlinepoint) <= RhinoMath.ZeroTolerance) return false;
      var p = plane;
      p.Origin = p.ClosestPoint(centerpoint);
      if (rotationInPlane != 0.0) p.Rotate(rotationInPlane, p.ZAxis);
      p.ClosestParameter(radiuspoint, out double rx, out double ry);
      p.ClosestParameter(dimlinepoint, out double dx, out double dy);
      Plane = p; CenterPoint = Point2d.Origin; RadiusPoint = new Point2d(rx, ry); DimlinePoint = new Point2d(dx, dy);
      return true;
    }
    public bool Get3dPoints(out Point3d centerpoint, out Point3d radiuspoint, out Point3d dimlinepoint, out Point3d kneepoint)
    {
      var p = Plane;
      centerpoint = p.PointAt(CenterPoint.X, CenterPoint.Y);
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
