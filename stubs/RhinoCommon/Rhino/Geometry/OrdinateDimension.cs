// Stand-in for the host's ordinate dimension: a measured point, a leader point and kinks.
using System;
using System.Collections.Generic;
using Rhino.DocObjects;

namespace Rhino.Geometry
{
  [Serializable]
  public class OrdinateDimension : Dimension
  {
    public enum MeasuredDirection : byte { Unset = 0, Xaxis = 1, Yaxis = 2, XAxis = Xaxis, YAxis = Yaxis }

    public OrdinateDimension() { }

    public override AnnotationType AnnotationType => AnnotationType.Ordinate;
    public MeasuredDirection Direction { get; set; } = MeasuredDirection.Xaxis;
    /// <summary>Plane coordinates; the base point is the plane origin.</summary>
    public Point2d DefPoint { get; set; }
    public Point2d LeaderPoint { get; set; }
    public double KinkOffset1 { get; set; }
    public double KinkOffset2 { get; set; }
    public override double NumericValue => Direction == MeasuredDirection.Yaxis ? DefPoint.Y : DefPoint.X;
    public Point2d KinkPoint1 => Direction == MeasuredDirection.Yaxis ? new Point2d(LeaderPoint.X - Math.Sign(LeaderPoint.X - DefPoint.X) * (KinkOffset1 + KinkOffset2), DefPoint.Y) : new Point2d(DefPoint.X, LeaderPoint.Y - Math.Sign(LeaderPoint.Y - DefPoint.Y) * (KinkOffset1 + KinkOffset2));
    public Point2d KinkPoint2 => Direction == MeasuredDirection.Yaxis ? new Point2d(LeaderPoint.X - Math.Sign(LeaderPoint.X - DefPoint.X) * KinkOffset1, LeaderPoint.Y) : new Point2d(LeaderPoint.X, LeaderPoint.Y - Math.Sign(LeaderPoint.Y - DefPoint.Y) * KinkOffset1);

    public static OrdinateDimension Create(DimensionStyle dimStyle, Plane plane, MeasuredDirection direction, Point3d basepoint, Point3d defpoint, Point3d leaderpoint, double kinkoffset1, double kinkoffset2)
    {
      var p = plane;
      p.Origin = p.ClosestPoint(basepoint);
      p.ClosestParameter(defpoint, out double dx, out double dy);
      p.ClosestParameter(leaderpoint, out double lx, out double ly);
      if (direction == MeasuredDirection.Unset) direction = Math.Abs(lx - dx) > Math.Abs(ly - dy) ? MeasuredDirection.Yaxis : MeasuredDirection.Xaxis;
      var dim = new OrdinateDimension { Plane = p, Direction = direction, DefPoint = new Point2d(dx, dy), LeaderPoint = new Point2d(lx, ly), KinkOffset1 = kinkoffset1, KinkOffset2 = kinkoffset2 };
      if (dimStyle != null) dim.DimensionStyleId = dimStyle.Id;
      return dim;
    }
    /// <summary>Sets the plane, direction, points and kink offsets as Create makes them.</summary>
    public bool AdjustFromPoints(Plane plane, MeasuredDirection direction, Point3d basepoint, Point3d defpoint, Point3d leaderpoint, double kinkoffset1, double kinkoffset2)
    {
      var dim = Create(null, plane, direction, basepoint, defpoint, leaderpoint, kinkoffset1, kinkoffset2);
      Plane = dim.Plane; Direction = dim.Direction; DefPoint = dim.DefPoint; LeaderPoint = dim.LeaderPoint; KinkOffset1 = dim.KinkOffset1; KinkOffset2 = dim.KinkOffset2;
      return true;
    }
    public bool Get3dPoints(out Point3d basepoint, out Point3d defpoint, out Point3d leaderpoint, out Point3d kinkpoint1, out Point3d kinkpoint2)
    {
      var p = Plane;
      basepoint = p.Origin;
      defpoint = p.PointAt(DefPoint.X, DefPoint.Y);
      leaderpoint = p.PointAt(LeaderPoint.X, LeaderPoint.Y);
      kinkpoint1 = p.PointAt(KinkPoint1.X, KinkPoint1.Y);
      kinkpoint2 = p.PointAt(KinkPoint2.X, KinkPoint2.Y);
      return true;
    }
    internal override IEnumerable<Point3d> AnnotationPoints()
    {
      Get3dPoints(out var b, out var d, out var l, out var k1, out var k2);
      return new[] { b, d, l, k1, k2 };
    }
  }
}
