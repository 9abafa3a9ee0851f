// Stand-in for the older host API's point list.
using System.Collections.Generic;

namespace RMA.OpenNURBS
{
  public class On3dPointArray : IOn3dPointArray
  {
    internal readonly List<On3dPoint> m_points = new List<On3dPoint>();
    public On3dPointArray() { }
    public On3dPointArray(int capacity) { m_points.Capacity = capacity; }
    public On3dPointArray(IOn3dPointArray other) { for (int i = 0; i < other.Count(); i++) m_points.Add(new On3dPoint(other[i])); }
    public int Count() { return m_points.Count; }
    public IOn3dPoint this[int index] { get { return m_points[index]; } set { m_points[index] = new On3dPoint(value); } }
    public void Append(IOn3dPoint point) { m_points.Add(new On3dPoint(point)); }
    public void Append(double x, double y, double z) { m_points.Add(new On3dPoint(x, y, z)); }
    public void Insert(int index, IOn3dPoint point) { m_points.Insert(index, new On3dPoint(point)); }
    public void Remove(int index) { m_points.RemoveAt(index); }
    public void Empty() { m_points.Clear(); }
    public OnBoundingBox BoundingBox() { var b = new OnBoundingBox(); foreach (var p in m_points) b.Union(p); return b; }
  }
}
