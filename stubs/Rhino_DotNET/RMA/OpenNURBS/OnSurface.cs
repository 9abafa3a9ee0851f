// Stand-in for the older host API's surface, over the newer API's surface.
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class OnSurface : OnGeometry, IOnSurface
  {
    public OnSurface(Surface surface) : base(surface) { }
    internal Surface Surface => (Surface)m_geometry;
    public OnSurface DuplicateSurface() { return (OnSurface)DuplicateGeometry(); }
    public OnInterval Domain(int direction) { var d = Surface.Domain(direction); return new OnInterval(d.T0, d.T1); }
    public On3dPoint PointAt(double u, double v) { return new On3dPoint(Surface.PointAt(u, v)); }
    public On3dVector NormalAt(double u, double v) { return new On3dVector(Surface.NormalAt(u, v)); }
  }
}
