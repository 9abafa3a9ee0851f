// Stand-in for the older host API's line segment.
namespace RMA.OpenNURBS
{
  public class OnLine : IOnLine
  {
    On3dPoint m_from = new On3dPoint(), m_to = new On3dPoint();
    public OnLine() { }
    public OnLine(IOn3dPoint from, IOn3dPoint to) { m_from = new On3dPoint(from); m_to = new On3dPoint(to); }
    public OnLine(IOnLine other) : this(other.from, other.to) { }
    public IOn3dPoint from { get { return m_from; } set { m_from = new On3dPoint(value); } }
    public IOn3dPoint to { get { return m_to; } set { m_to = new On3dPoint(value); } }
    public double Length() { return m_from.DistanceTo(m_to); }
    public On3dVector Direction() { return m_to - m_from; }
    public On3dVector Tangent() { var d = Direction(); d.Unitize(); return d; }
    public On3dPoint PointAt(double t) { return new On3dPoint(m_from.x + t * (m_to.x - m_from.x), m_from.y + t * (m_to.y - m_from.y), m_from.z + t * (m_to.z - m_from.z)); }
    public bool ClosestPointTo(IOn3dPoint point, ref double t)
    {
      var d = Direction(); double l2 = d * d;
      if (l2 <= 0) { t = 0; return false; }
      t = ((point.x - m_from.x) * d.x + (point.y - m_from.y) * d.y + (point.z - m_from.z) * d.z) / l2;
      return true;
    }
    public OnBoundingBox BoundingBox() { var b = new OnBoundingBox(); b.Union(m_from); b.Union(m_to); return b; }
    public double DistanceTo(IOn3dPoint point)
    {
      double t = 0;
      if (!ClosestPointTo(point, ref t)) return m_from.DistanceTo(point);
      t = System.Math.Max(0, System.Math.Min(1, t));
      return PointAt(t).DistanceTo(point);
    }
    public bool Transform(IOnXform xform) { m_from.Transform(xform); m_to.Transform(xform); return true; }
  }
}
