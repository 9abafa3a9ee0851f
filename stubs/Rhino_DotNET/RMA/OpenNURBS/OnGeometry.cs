// Stand-in for the older host API's geometry base, over the newer API's geometry.
namespace RMA.OpenNURBS
{
  public abstract class OnGeometry : IOnGeometry
  {
    internal global::Rhino.Geometry.GeometryBase m_geometry;
    protected OnGeometry() { }
    internal OnGeometry(global::Rhino.Geometry.GeometryBase geometry) { m_geometry = geometry; }

    public virtual bool IsValid() { return m_geometry != null && m_geometry.IsValid; }
    public OnBoundingBox BoundingBox() { return m_geometry == null ? new OnBoundingBox() : new OnBoundingBox(m_geometry.GetBoundingBox(true)); }
    public bool GetBoundingBox(ref OnBoundingBox bbox, bool growBox)
    {
      var b = BoundingBox();
      if (!b.IsValid()) return false;
      if (growBox && bbox != null) bbox.Union(b); else bbox = b;
      return true;
    }
    public virtual bool Transform(IOnXform xform) { return m_geometry != null && m_geometry.Transform(xform.ToTransform()); }
    public OnGeometry DuplicateGeometry() { var g = (OnGeometry)MemberwiseClone(); g.m_geometry = m_geometry?.Duplicate(); return g; }
    public global::Rhino.Geometry.GeometryBase ToGeometryBase() { return m_geometry; }
    public OnGeometry DuplicateOnObject() { return DuplicateGeometry(); }
    /// <summary>The object as geometry, or null when it is none.</summary>
    public static OnGeometry Cast(IOnGeometry geometry) { return geometry as OnGeometry; }
  }
}
