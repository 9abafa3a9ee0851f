// Stand-in for the older host API's 4x4 transform, over the newer API's transform.
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class OnXform : IOnXform
  {
    Transform m_value = Transform.Identity;

    public OnXform() { }
    public OnXform(double diagonal) { m_value = new Transform(diagonal); }
    public OnXform(IOnXform other) { m_value = other.ToTransform(); }
    public OnXform(Transform xform) { m_value = xform; }

    [System.Runtime.CompilerServices.IndexerName("m_xform")]
    public double this[int row, int column] { get { return m_value[row, column]; } set { m_value[row, column] = value; } }
    public bool IsIdentity() { return m_value.IsIdentity; }
    internal Transform Value => m_value;
    public void Identity() { m_value = Transform.Identity; }
    public void Zero() { m_value = new Transform(0.0); m_value.M33 = 0; }
    public void Translation(IOn3dVector delta) { m_value = Transform.Translation(delta.x, delta.y, delta.z); }
    public void Translation(double dx, double dy, double dz) { m_value = Transform.Translation(dx, dy, dz); }
    public void Scale(IOn3dPoint fixedPoint, double scale) { m_value = Transform.Scale(new Point3d(fixedPoint.x, fixedPoint.y, fixedPoint.z), scale); }
    public void Rotation(double angle, IOn3dVector axis, IOn3dPoint center)
    {
      m_value = Transform.Rotation(angle, new Vector3d(axis.x, axis.y, axis.z), new Point3d(center.x, center.y, center.z));
    }
    /// <summary>Maps coordinates relative to plane0 to coordinates relative to plane1.</summary>
    public bool ChangeBasis(IOnPlane plane0, IOnPlane plane1)
    {
      m_value = Transform.ChangeBasis(new OnPlane(plane0).ToPlane(), new OnPlane(plane1).ToPlane());
      return m_value.IsValid;
    }
    public bool Invert() { if (!m_value.TryGetInverse(out var inv)) return false; m_value = inv; return true; }
    public static OnXform operator *(OnXform a, IOnXform b) { return new OnXform(a.m_value * b.ToTransform()); }
  }
}
