// Stand-in for the older host API's NURBS curve, over the newer API's NURBS curve.
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class OnNurbsCurve : OnCurve
  {
    public OnNurbsCurve() : base(new NurbsCurve(1, 2)) { }
    public OnNurbsCurve(NurbsCurve curve) : base(curve) { }
    public OnNurbsCurve(IOnCurve curve) : base(((OnCurve)curve).Curve.ToNurbsCurve()) { }
    public int Order() { return ((NurbsCurve)m_geometry).Order; }
    public int CVCount() { return ((NurbsCurve)m_geometry).Points.Count; }
    public static OnNurbsCurve Cast(IOnGeometry geometry) { return geometry as OnNurbsCurve; }
  }
}
