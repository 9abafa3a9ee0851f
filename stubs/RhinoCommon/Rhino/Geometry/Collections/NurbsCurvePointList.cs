// Stand-in for the host's NURBS curve control point list.
using System.Collections;
using System.Collections.Generic;

namespace Rhino.Geometry.Collections
{
  public class NurbsCurvePointList : IEnumerable<ControlPoint>
  {
    readonly NurbsCurve m_curve;
    internal NurbsCurvePointList(NurbsCurve curve) { m_curve = curve; }
    public int Count => m_curve.m_cv.Length;
    public ControlPoint this[int index]
    {
      get { var p = m_curve.m_cv[index]; return new ControlPoint(new Point3d(p), p.W); }
      set { SetPoint(index, value.Location, value.Weight); }
    }
    /// <summary>
    /// This stub keeps the weight already stored at the index. RhinoCommon sets the weight to 1
    /// with this overload, so the two differ on a rational curve.
    /// </summary>
    public bool SetPoint(int index, Point3d point) { return SetPoint(index, point, m_curve.m_cv[index].W); }
    public bool SetPoint(int index, Point3d point, double weight)
    {
      m_curve.m_cv[index] = new Point4d(point.X * weight, point.Y * weight, point.Z * weight, weight);
      return true;
    }
    public bool SetPoint(int index, double x, double y, double z) { return SetPoint(index, new Point3d(x, y, z)); }
    public bool SetPoint(int index, double x, double y, double z, double weight) { return SetPoint(index, new Point3d(x, y, z), weight); }
    public bool GetPoint(int index, out Point3d point) { point = new Point3d(m_curve.m_cv[index]); return true; }
    public double GetWeight(int index) { return m_curve.m_cv[index].W; }
    public bool SetWeight(int index, double weight)
    {
      var p = new Point3d(m_curve.m_cv[index]);
      return SetPoint(index, p, weight);
    }
    public double ControlPolygonLength()
    {
      double len = 0;
      for (int i = 1; i < Count; i++) len += new Point3d(m_curve.m_cv[i - 1]).DistanceTo(new Point3d(m_curve.m_cv[i]));
      return len;
    }
    public Polyline ControlPolygon()
    {
      var pl = new Polyline();
      for (int i = 0; i < Count; i++) pl.Add(new Point3d(m_curve.m_cv[i]));
      return pl;
    }
    public IEnumerator<ControlPoint> GetEnumerator() { for (int i = 0; i < Count; i++) yield return this[i]; }
    IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
  }
}
