// Stand-in for the older host API's circle.
using System;

namespace RMA.OpenNURBS
{
  public class OnCircle : IOnCircle
  {
    OnPlane m_plane = new OnPlane();
    public OnCircle() { radius = 1; }
    public OnCircle(IOnPlane plane, double radius) { m_plane = new OnPlane(plane); this.radius = radius; }
    public OnCircle(IOnCircle other) { m_plane = new OnPlane(other.plane); radius = other.radius; }
    public OnCircle(IOn3dPoint center, double radius) { m_plane = new OnPlane(center, On3dVector.ZAxis); this.radius = radius; }
    public IOnPlane plane { get { return m_plane; } set { m_plane = new OnPlane(value); } }
    public double radius { get; set; }
    public double Diameter() { return 2 * radius; }
    public double Circumference() { return 2 * Math.PI * radius; }
    public On3dPoint Center() { return new On3dPoint(m_plane.origin); }
    public On3dPoint PointAt(double t) { return m_plane.PointAt(radius * Math.Cos(t), radius * Math.Sin(t)); }
    public OnBoundingBox BoundingBox()
    {
      var c = new global::Rhino.Geometry.Circle(m_plane.ToPlane(), radius);
      return new OnBoundingBox(new global::Rhino.Geometry.ArcCurve(c).GetBoundingBox(true));
    }
  }
}
