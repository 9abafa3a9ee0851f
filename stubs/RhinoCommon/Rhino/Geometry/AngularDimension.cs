// Stand-in for the host's angular dimension: a centre, two extension directions and an arc radius.
using System;
using System.Collections.Generic;
using Rhino.DocObjects;

namespace Rhino.Geometry
{
  /// <summary>
  /// Keeps the dimension as a plane whose origin is the centre, plus the two definition points and
  /// a point on the dimension arc, all in that plane's 2D coordinates. The radius, angles, arrow
  /// points, lines and arc are all worked out from these when asked for. Create and
  /// AdjustFromPoints project their 3D points onto the plane. The extension-line overload first
  /// finds where the two lines cross and passes that point as the centre. AngleRadians is the
  /// counterclockwise sweep from the first to the second direction, in (0, 2π]: directions at 90°
  /// then 0° give 270°.
  /// </summary>
  [Serializable]
  public class AngularDimension : Dimension
  {
    public AngularDimension() { }
    /// <summary>The dimension of the arc's angle, its line offset from the arc.</summary>
    public AngularDimension(Arc arc, double offset)
    {
      var d = Create(null, arc, offset);
      Plane = d.Plane; DefPoint1 = d.DefPoint1; DefPoint2 = d.DefPoint2; DimlinePoint2d = d.DimlinePoint2d;
    }

    public override AnnotationType AnnotationType => AnnotationType.Angular;
    /// <summary>Plane coordinates: the centre is the plane origin.</summary>
    public Point2d DefPoint1 { get; set; }
    public Point2d DefPoint2 { get; set; }
    internal Point2d DimlinePoint2d { get; set; }
    /// <summary>The point the dimension arc passes through, in plane coordinates.</summary>
    public Point2d DimlinePoint { get { return DimlinePoint2d; } set { DimlinePoint2d = value; } }
    public Point2d CenterPoint => Point2d.Origin;
    public Point2d ArrowPoint1 => new Point2d(Radius * Math.Cos(A1), Radius * Math.Sin(A1));
    public Point2d ArrowPoint2 => new Point2d(Radius * Math.Cos(A2), Radius * Math.Sin(A2));
    public double Radius => Math.Sqrt(DimlinePoint2d.X * DimlinePoint2d.X + DimlinePoint2d.Y * DimlinePoint2d.Y);
    double A1 => Math.Atan2(DefPoint1.Y, DefPoint1.X);
    double A2 => Math.Atan2(DefPoint2.Y, DefPoint2.X);
    public double AngleRadians { get { double a = A2 - A1; while (a <= 0) a += 2 * Math.PI; return a; } }
    public double AngleDegrees => RhinoMath.ToDegrees(AngleRadians);
    public override double NumericValue => AngleDegrees;
    public Line Line1 => new Line(Plane.Origin, Plane.PointAt(DefPoint1.X, DefPoint1.Y));
    public Line Line2 => new Line(Plane.Origin, Plane.PointAt(DefPoint2.X, DefPoint2.Y));
    public Arc Arc
    {
      get
      {
        var p = Plane;
        p.Rotate(A1, p.ZAxis);
        return new Arc(new Circle(p, Radius), new Interval(0, AngleRadians));
      }
    }
    public double Offset => Radius;

    public static AngularDimension Create(DimensionStyle dimStyle, Plane plane, Vector3d horizontal, Point3d centerpoint, Point3d defpoint1, Point3d defpoint2, Point3d dimlinepoint)
    {
      var p = plane;
      p.Origin = p.ClosestPoint(centerpoint);
      if (horizontal.IsValid && !horizontal.IsZero)
      {
        var h = horizontal - p.ZAxis * (horizontal * p.ZAxis);
        if (h.Unitize()) p = new Plane(p.Origin, h, Vector3d.CrossProduct(p.ZAxis, h));
      }
      p.ClosestParameter(defpoint1, out double x1, out double y1);
      p.ClosestParameter(defpoint2, out double x2, out double y2);
      p.ClosestParameter(dimlinepoint, out double xd, out double yd);
      var dim = new AngularDimension { Plane = p, DefPoint1 = new Point2d(x1, y1), DefPoint2 = new Point2d(x2, y2), DimlinePoint2d = new Point2d(xd, yd) };
      if (dimStyle != null) dim.DimensionStyleId = dimStyle.Id;
      return dim;
    }
    public static AngularDimension Create(DimensionStyle dimStyle, Arc arc, double offset)
    {
      var p = arc.Plane;
      var d1 = arc.StartPoint; var d2 = arc.EndPoint;
      var mid = arc.MidPoint; var dir = mid - arc.Center; dir.Unitize();
      return Create(dimStyle, p, p.XAxis, arc.Center, d1, d2, mid + dir * offset);
    }
    /// <summary>Reshapes the dimension: the centre, the two definition points and the point the arc passes
    /// through, taken onto the plane. False when a definition point lies on the centre.</summary>
    public bool AdjustFromPoints(Plane plane, Point3d centerpoint, Point3d defpoint1, Point3d defpoint2, Point3d dimlinepoint)
    {
      if (!plane.IsValid) return false;
      var p = plane;
      p.Origin = p.ClosestPoint(centerpoint);
      p.ClosestParameter(defpoint1, out double x1, out double y1);
      p.ClosestParameter(defpoint2, out double x2, out double y2);
      p.ClosestParameter(dimlinepoint, out double xd, out double yd);
      if (new Vector2d(x1, y1).Length <= RhinoMath.ZeroTolerance || new Vector2d(x2, y2).Length <= RhinoMath.ZeroTolerance) return false;
      Plane = p; DefPoint1 = new Point2d(x1, y1); DefPoint2 = new Point2d(x2, y2); DimlinePoint2d = new Point2d(xd, yd);
      return true;
    }
    /// <summary>Reshapes the dimension from two extension lines (each from its definition point towards its
    /// direction point): the centre is where they cross in the plane. False when they are parallel.</summary>
    public bool AdjustFromPoints(Plane plane, Point3d extpoint1, Point3d extpoint2, Point3d dirpoint1, Point3d dirpoint2, Point3d dimlinepoint)
    {
      if (!plane.IsValid) return false;
      plane.ClosestParameter(extpoint1, out double ax, out double ay);
      plane.ClosestParameter(dirpoint1, out double bx, out double by);
      plane.ClosestParameter(extpoint2, out double cx, out double cy);
      plane.ClosestParameter(dirpoint2, out double dx, out double dy);
      double ux = bx - ax, uy = by - ay, vx = dx - cx, vy = dy - cy;
      double den = ux * vy - uy * vx;
      if (Math.Abs(den) <= RhinoMath.ZeroTolerance) return false;
      double t = ((cx - ax) * vy - (cy - ay) * vx) / den;
      return AdjustFromPoints(plane, plane.PointAt(ax + t * ux, ay + t * uy), extpoint1, extpoint2, dimlinepoint);
    }
    public bool Get3dPoints(out Point3d center, out Point3d defpt1, out Point3d defpt2, out Point3d arrowpt1, out Point3d arrowpt2, out Point3d dimline, out Point3d textpt)
    {
      var p = Plane;
      center = p.Origin;
      defpt1 = p.PointAt(DefPoint1.X, DefPoint1.Y);
      defpt2 = p.PointAt(DefPoint2.X, DefPoint2.Y);
      arrowpt1 = p.PointAt(Radius * Math.Cos(A1), Radius * Math.Sin(A1));
      arrowpt2 = p.PointAt(Radius * Math.Cos(A2), Radius * Math.Sin(A2));
      dimline = Plane.PointAt(DimlinePoint2d.X, DimlinePoint2d.Y);
      textpt = UseDefaultTextPoint ? Arc.MidPoint : p.PointAt(TextPosition.X, TextPosition.Y);
      return true;
    }
    internal override IEnumerable<Point3d> AnnotationPoints()
    {
      Get3dPoints(out var c, out var a, out var b, out var d, out var e, out var f, out _);
      return new[] { c, a, b, d, e, f };
    }
  }
}
