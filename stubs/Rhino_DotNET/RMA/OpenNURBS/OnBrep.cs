// Stand-in for the older host API's boundary representation, over the newer API's brep.
using Rhino.Geometry;

namespace RMA.OpenNURBS
{
  public class OnBrep : OnGeometry, IOnBrep
  {
    public OnBrep() : base(new Brep()) { }
    public OnBrep(Brep brep) : base(brep) { }
    public OnBrep(IOnBrep other) : base(((OnGeometry)other).m_geometry.Duplicate()) { }
    internal Brep Brep => (Brep)m_geometry;
    public OnBrep Duplicate() { return (OnBrep)DuplicateGeometry(); }
    public int FaceCount() { return Brep.Faces.Count; }
    public bool IsSolid() { return Brep.IsSolid; }
  }
}
