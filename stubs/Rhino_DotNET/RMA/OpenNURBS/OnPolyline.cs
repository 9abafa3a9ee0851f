// Stand-in for the older host API's polyline.
namespace RMA.OpenNURBS
{
  public class OnPolyline : On3dPointArray, IOnPolyline
  {
    public OnPolyline() { }
    public OnPolyline(IOn3dPointArray points) : base(points) { }
    public int PointCount() { return Count(); }
    public int SegmentCount() { return System.Math.Max(0, Count() - 1); }
    public bool IsClosed(double tolerance) { return Count() >= 4 && m_points[0].DistanceTo(m_points[Count() - 1]) <= tolerance; }
    public double Length() { double l = 0; for (int i = 1; i < Count(); i++) l += m_points[i - 1].DistanceTo(m_points[i]); return l; }
    public OnLine Segment(int index) { return new OnLine(m_points[index], m_points[index + 1]); }
    public On3dPoint PointAt(double t)
    {
      // Empty gives the unset point here; openNURBS returns the origin.
      if (Count() == 0) return On3dPoint.UnsetPoint;
      int i = (int)System.Math.Floor(t);
      if (i < 0) i = 0;
      if (i >= SegmentCount()) return new On3dPoint(m_points[Count() - 1]);
      return Segment(i).PointAt(t - i);
    }
  }
}
