// Stand-in for the older host API's bounding box.
using System;

namespace RMA.OpenNURBS
{
  public class OnBoundingBox : IOnBoundingBox
  {
    public On3dPoint m_min = new On3dPoint(1, 0, 0);
    public On3dPoint m_max = new On3dPoint(-1, 0, 0);

    public OnBoundingBox() { }
    public OnBoundingBox(IOn3dPoint min, IOn3dPoint max) { m_min = new On3dPoint(min); m_max = new On3dPoint(max); }
    public OnBoundingBox(IOnBoundingBox other) { m_min = new On3dPoint(other.Min()); m_max = new On3dPoint(other.Max()); }
    public OnBoundingBox(global::Rhino.Geometry.BoundingBox box) { m_min = new On3dPoint(box.Min); m_max = new On3dPoint(box.Max); }

    public IOn3dPoint Min() { return m_min; }
    public IOn3dPoint Max() { return m_max; }
    public bool IsValid() { return m_min.IsValid() && m_max.IsValid() && m_min.x <= m_max.x && m_min.y <= m_max.y && m_min.z <= m_max.z; }
    public On3dPoint Center() { return new On3dPoint(0.5 * (m_min.x + m_max.x), 0.5 * (m_min.y + m_max.y), 0.5 * (m_min.z + m_max.z)); }
    public On3dVector Diagonal() { return m_max - m_min; }
    public void Destroy() { m_min = new On3dPoint(1, 0, 0); m_max = new On3dPoint(-1, 0, 0); }
    public bool Set(IOn3dPoint point, int growBox)
    {
      if (growBox != 0 && IsValid())
      {
        m_min.Set(Math.Min(m_min.x, point.x), Math.Min(m_min.y, point.y), Math.Min(m_min.z, point.z));
        m_max.Set(Math.Max(m_max.x, point.x), Math.Max(m_max.y, point.y), Math.Max(m_max.z, point.z));
      }
      else { m_min = new On3dPoint(point); m_max = new On3dPoint(point); }
      return true;
    }
    public bool Union(IOnBoundingBox other)
    {
      if (other == null || !other.IsValid()) return IsValid();
      if (!IsValid()) { m_min = new On3dPoint(other.Min()); m_max = new On3dPoint(other.Max()); return true; }
      Set(other.Min(), 1); Set(other.Max(), 1);
      return true;
    }
    public bool Union(IOn3dPoint point) { return Set(point, IsValid() ? 1 : 0); }
    public global::Rhino.Geometry.BoundingBox ToBoundingBox() { return new global::Rhino.Geometry.BoundingBox(m_min.ToPoint3d(), m_max.ToPoint3d()); }
  }
}
