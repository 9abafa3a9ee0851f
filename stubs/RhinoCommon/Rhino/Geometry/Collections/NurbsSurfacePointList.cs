// Stand-in for the control points of the host's NURBS surface.
namespace Rhino.Geometry.Collections
{
  public class NurbsSurfacePointList
  {
    readonly NurbsSurface m_surface;
    internal NurbsSurfacePointList(NurbsSurface surface) { m_surface = surface; }
    public int CountU => m_surface.PointCountU;
    public int CountV => m_surface.PointCountV;
    public int Count => CountU * CountV;
    public bool GetPoint(int u, int v, out Point3d point) { point = m_surface.GetControlPoint(u, v); return true; }
    public ControlPoint GetControlPoint(int u, int v) { return new ControlPoint(m_surface.GetControlPoint(u, v), m_surface.GetWeight(u, v)); }
    /// <summary>
    /// This stub keeps the weight already stored at (u, v), unlike RhinoCommon, where this overload
    /// sets the weight to 1.
    /// </summary>
    public bool SetPoint(int u, int v, Point3d point) { return m_surface.SetControlPoint(u, v, point, m_surface.GetWeight(u, v)); }
    public bool SetPoint(int u, int v, Point3d point, double weight) { return m_surface.SetControlPoint(u, v, point, weight); }
    public double GetWeight(int u, int v) { return m_surface.GetWeight(u, v); }
    /// <summary>The Greville parameters of a control point: in each direction the average of the degree knots that follow its index.</summary>
    public Point2d GetGrevillePoint(int u, int v) { return new Point2d(Greville(m_surface.m_knots_u, m_surface.DegreeU, u), Greville(m_surface.m_knots_v, m_surface.DegreeV, v)); }
    static double Greville(double[] knots, int degree, int index)
    {
      if (degree < 1) return knots[System.Math.Min(index, knots.Length - 1)];
      double sum = 0;
      for (int k = index; k < index + degree; k++) sum += knots[k];
      return sum / degree;
    }
    public bool SetWeight(int u, int v, double weight) { return m_surface.SetControlPoint(u, v, m_surface.GetControlPoint(u, v), weight); }
  }
}
