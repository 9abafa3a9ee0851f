// Stand-in for the host's linear dimension: two definition points and a dimension line point in its plane.
using System;
using System.Collections.Generic;
using Rhino.DocObjects;

namespace Rhino.Geometry
{
  [Serializable]
  public class LinearDimension : Dimension
  {
    AnnotationType m_type = AnnotationType.Aligned;

    public LinearDimension() { }
    /// <summary>A dimension in the plane between two extension points with its line through the third (plane coordinates).</summary>
    public LinearDimension(Plane dimensionPlane, Point2d extensionLine1End, Point2d extensionLine2End, Point2d pointOnDimensionLine)
    {
      Plane = dimensionPlane; DefPoint1 = extensionLine1End; DefPoint2 = extensionLine2End; DimlinePoint = pointOnDimensionLine;
    }

    public override AnnotationType AnnotationType => m_type;
    public bool Aligned { get { return m_type == AnnotationType.Aligned; } set { m_type = value ? AnnotationType.Aligned : AnnotationType.Rotated; } }
    /// <summary>Definition points and dimension line point in plane coordinates (x measured along the plane's x axis).</summary>
    public Point2d DefPoint1 { get; set; }
    public Point2d DefPoint2 { get; set; }
    public Point2d DimlinePoint { get; set; }
    public Point2d ArrowPoint1 => new Point2d(DefPoint1.X, DimlinePoint.Y);
    public Point2d ArrowPoint2 => new Point2d(DefPoint2.X, DimlinePoint.Y);
    public override double NumericValue => Math.Abs(DefPoint2.X - DefPoint1.X);
    public double DistanceBetweenArrowTips => NumericValue;
    public Point2d ExtensionLine1End => ArrowPoint1;
    public Point2d ExtensionLine2End => ArrowPoint2;
    public Point2d Arrowhead1End => ArrowPoint1;
    public Point2d Arrowhead2End => ArrowPoint2;
    public Point2d DimensionLinePoint { get { return DimlinePoint; } set { DimlinePoint = value; } }

    public static LinearDimension Create(AnnotationType dimtype, DimensionStyle dimStyle, Plane plane, Vector3d horizontal, Point3d defpoint1, Point3d defpoint2, Point3d dimlinepoint, double rotationInPlane)
    {
      var p = plane;
      if (horizontal.IsValid && !horizontal.IsZero)
      {
        var h = horizontal - p.ZAxis * (horizontal * p.ZAxis);
        if (h.Unitize()) p = new Plane(plane.Origin, h, Vector3d.CrossProduct(plane.ZAxis, h));
      }
      if (dimtype == AnnotationType.Aligned)
      {
        var d = defpoint2 - defpoint1;
        d -= p.ZAxis * (d * p.ZAxis);
        if (d.Unitize()) p = new Plane(p.Origin, d, Vector3d.CrossProduct(p.ZAxis, d));
      }
      else if (rotationInPlane != 0) p.Rotate(rotationInPlane, p.ZAxis);
      p.ClosestParameter(defpoint1, out double x1, out double y1);
      p.ClosestParameter(defpoint2, out double x2, out double y2);
      p.ClosestParameter(dimlinepoint, out double xd, out double yd);
      var dim = new LinearDimension { Plane = p, m_type = dimtype == AnnotationType.Aligned ? AnnotationType.Aligned : AnnotationType.Rotated };
      dim.DefPoint1 = new Point2d(x1, y1); dim.DefPoint2 = new Point2d(x2, y2); dim.DimlinePoint = new Point2d(xd, yd);
      if (dimStyle != null) dim.DimensionStyleId = dimStyle.Id;
      return dim;
    }
    /// <summary>Sets the two definition points and the dimension line point, in plane coordinates.</summary>
    public void SetLocations(Point2d extensionLine1End, Point2d extensionLine2End, Point2d pointOnDimensionLine)
    {
      DefPoint1 = extensionLine1End; DefPoint2 = extensionLine2End; DimlinePoint = pointOnDimensionLine;
    }
    public bool Get3dPoints(out Point3d extensionLine1End, out Point3d extensionLine2End, out Point3d arrowhead1End, out Point3d arrowhead2End, out Point3d dimlinepoint, out Point3d textpoint)
    {
      var p = Plane;
      extensionLine1End = p.PointAt(DefPoint1.X, DefPoint1.Y);
      extensionLine2End = p.PointAt(DefPoint2.X, DefPoint2.Y);
      arrowhead1End = p.PointAt(ArrowPoint1.X, ArrowPoint1.Y);
      arrowhead2End = p.PointAt(ArrowPoint2.X, ArrowPoint2.Y);
      dimlinepoint = p.PointAt(DimlinePoint.X, DimlinePoint.Y);
      textpoint = UseDefaultTextPoint ? p.PointAt(0.5 * (DefPoint1.X + DefPoint2.X), DimlinePoint.Y) : p.PointAt(TextPosition.X, TextPosition.Y);
      return true;
    }
    internal override IEnumerable<Point3d> AnnotationPoints()
    {
      Get3dPoints(out var a, out var b, out var c, out var d, out var e, out _);
      return new[] { a, b, c, d, e };
    }
  }
}
