// Stand-in for the older host API's poly curve, over the newer API's poly curve.
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class OnPolyCurve : OnCurve
  {
    public OnPolyCurve() : base(new PolyCurve()) { }
    public OnPolyCurve(PolyCurve curve) : base(curve) { }
    public int Count() { return ((PolyCurve)m_geometry).SegmentCount; }
    public OnCurve SegmentCurve(int index) { return new OnCurve(((PolyCurve)m_geometry).SegmentCurve(index).DuplicateCurve()); }
    public bool Append(IOnCurve curve) { return ((PolyCurve)m_geometry).Append(((OnCurve)curve).Curve.DuplicateCurve()); }
    public static OnPolyCurve Cast(IOnGeometry geometry) { return geometry as OnPolyCurve; }
  }
}
