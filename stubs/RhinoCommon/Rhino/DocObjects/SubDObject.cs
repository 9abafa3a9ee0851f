// Stand-in for the host's subdivision object in the document.
namespace Rhino.DocObjects
{
  public class SubDObject : RhinoObject
  {
    internal SubDObject() { }
    public Geometry.SubD SubDGeometry => (Geometry.SubD)m_geometry;
  }
}
