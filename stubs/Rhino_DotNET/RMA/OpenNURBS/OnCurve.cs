// Stand-in for the older host API's curve, over the newer API's curve.
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class OnCurve : OnGeometry, IOnCurve
  {
    protected OnCurve() { }
    public OnCurve(Curve curve) : base(curve) { }
    internal Curve Curve => (Curve)m_geometry;

    public OnInterval Domain() { var d = Curve.Domain; return new OnInterval(d.T0, d.T1); }
    public On3dPoint PointAt(double t) { return new On3dPoint(Curve.PointAt(t)); }
    public On3dPoint PointAtStart() { return new On3dPoint(Curve.PointAtStart); }
    public On3dPoint PointAtEnd() { return new On3dPoint(Curve.PointAtEnd); }
    public On3dVector TangentAt(double t) { return new On3dVector(Curve.TangentAt(t)); }
    public bool IsClosed() { return Curve.IsClosed; }
    public bool GetLength(ref double length) { length = Curve.GetLength(); return true; }
    public bool GetClosestPoint(IOn3dPoint point, ref double t) { bool ok = Curve.ClosestPoint(new Point3d(point.x, point.y, point.z), out double u); t = u; return ok; }
    public OnCurve DuplicateCurve() { return (OnCurve)DuplicateGeometry(); }
    public bool Reverse() { return Curve.Reverse(); }
  }
}
