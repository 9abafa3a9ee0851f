// Stand-in for the host's hatch document object.
namespace Rhino.DocObjects
{
  public class HatchObject : RhinoObject
  {
    internal HatchObject() { }
    public Geometry.Hatch HatchGeometry => m_geometry as Geometry.Hatch;
  }
}
