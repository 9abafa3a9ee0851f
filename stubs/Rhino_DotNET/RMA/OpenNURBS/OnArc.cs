// Stand-in for the older host API's arc: a circle and an angle interval.
namespace RMA.OpenNURBS
{
  public class OnArc : OnCircle, IOnArc
  {
    OnInterval m_angle = new OnInterval(0, 2 * System.Math.PI);
    public OnArc() { }
    public OnArc(IOnCircle circle, double angleRadians) : base(circle.plane, circle.radius) { m_angle = new OnInterval(0, angleRadians); }
    public OnArc(IOnArc other) : base(other.plane, other.radius) { m_angle = new OnInterval(other.Domain()); }
    public OnArc(IOnPlane plane, double radius, double angleRadians) : base(plane, radius) { m_angle = new OnInterval(0, angleRadians); }
    public IOnInterval Domain() { return m_angle; }
    public double AngleRadians() { return m_angle.Length(); }
    public double AngleDegrees() { return m_angle.Length() * 180.0 / System.Math.PI; }
    public On3dPoint StartPoint() { return PointAt(m_angle.m_t[0]); }
    public On3dPoint EndPoint() { return PointAt(m_angle.m_t[1]); }
    public On3dPoint MidPoint() { return PointAt(m_angle.Mid()); }
    public double Length() { return System.Math.Abs(AngleRadians() * radius); }
  }
}
