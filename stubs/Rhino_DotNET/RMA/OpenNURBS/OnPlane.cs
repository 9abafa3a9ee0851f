// Stand-in for the older host API's plane, over the newer API's plane.
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class OnPlane : IOnPlane
  {
    Plane m_plane = Plane.WorldXY;

    public OnPlane() { }
    public OnPlane(IOnPlane other) { m_plane = new Plane(P(other.origin), V(other.xaxis), V(other.yaxis)); }
    public OnPlane(IOn3dPoint origin, IOn3dVector normal) { m_plane = new Plane(P(origin), V(normal)); }
    public OnPlane(IOn3dPoint origin, IOn3dVector xDirection, IOn3dVector yDirection) { m_plane = new Plane(P(origin), V(xDirection), V(yDirection)); }
    public OnPlane(IOn3dPoint origin, IOn3dPoint xPoint, IOn3dPoint yPoint) { m_plane = new Plane(P(origin), P(xPoint), P(yPoint)); }
    public OnPlane(Plane plane) { m_plane = plane; }
    static Point3d P(IOn3dPoint p) { return new Point3d(p.x, p.y, p.z); }
    static Vector3d V(IOn3dVector v) { return new Vector3d(v.x, v.y, v.z); }

    public static OnPlane World_xy => new OnPlane(Plane.WorldXY);
    public IOn3dPoint origin => new On3dPoint(m_plane.Origin);
    public IOn3dVector xaxis => new On3dVector(m_plane.XAxis);
    public IOn3dVector yaxis => new On3dVector(m_plane.YAxis);
    public IOn3dVector zaxis => new On3dVector(m_plane.ZAxis);
    public IOn3dVector Normal() { return zaxis; }
    public bool IsValid() { return m_plane.IsValid; }
    public On3dPoint PointAt(double s, double t) { return new On3dPoint(m_plane.PointAt(s, t)); }
    public On3dPoint PointAt(double s, double t, double c) { return new On3dPoint(m_plane.PointAt(s, t, c)); }
    public bool ClosestPointTo(IOn3dPoint point, ref double s, ref double t) { bool ok = m_plane.ClosestParameter(P(point), out double a, out double b); s = a; t = b; return ok; }
    public On3dPoint ClosestPointTo(IOn3dPoint point) { return new On3dPoint(m_plane.ClosestPoint(P(point))); }
    public double DistanceTo(IOn3dPoint point) { return m_plane.DistanceTo(P(point)); }
    public bool SetOrigin(IOn3dPoint origin) { m_plane.Origin = P(origin); return true; }
    public bool Transform(IOnXform xform) { var p = m_plane; bool ok = p.Transform(xform.ToTransform()); m_plane = p; return ok; }
    public bool CreateFromNormal(IOn3dPoint origin, IOn3dVector normal) { m_plane = new Plane(P(origin), V(normal)); return m_plane.IsValid; }
    public bool CreateFromFrame(IOn3dPoint origin, IOn3dVector xDirection, IOn3dVector yDirection) { m_plane = new Plane(P(origin), V(xDirection), V(yDirection)); return m_plane.IsValid; }
    /// <summary>The plane equation follows the frame here; nothing to update.</summary>
    public bool UpdateEquation() { return m_plane.IsValid; }
    public void Flip() { m_plane.Flip(); }
    public Plane ToPlane() { return m_plane; }
  }
}
