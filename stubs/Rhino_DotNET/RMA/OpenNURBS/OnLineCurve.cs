// Stand-in for the older host API's line curve.
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class OnLineCurve : OnCurve
  {
    public OnLineCurve() : base(new LineCurve(Point3d.Origin, Point3d.Origin)) { }
    public OnLineCurve(IOnLine line) : base(new LineCurve(new Point3d(line.from.x, line.from.y, line.from.z), new Point3d(line.to.x, line.to.y, line.to.z))) { }
    public OnLineCurve(IOn3dPoint from, IOn3dPoint to) : base(new LineCurve(new Point3d(from.x, from.y, from.z), new Point3d(to.x, to.y, to.z))) { }
    /// <summary>The curve as a line curve, or null when it is another kind.</summary>
    public static OnLineCurve Cast(IOnGeometry geometry) { return geometry as OnLineCurve; }
    public OnLine m_line { get { var l = ((LineCurve)m_geometry).Line; return new OnLine(new On3dPoint(l.From), new On3dPoint(l.To)); } }
  }
}
