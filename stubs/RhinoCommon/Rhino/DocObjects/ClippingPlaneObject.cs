// Stand-in for the host's clipping plane object.
namespace Rhino.DocObjects
{
  public class ClippingPlaneObject : RhinoObject
  {
    internal ClippingPlaneObject() { }
    public Geometry.ClippingPlaneSurface ClippingPlaneGeometry => (Geometry.ClippingPlaneSurface)m_geometry;
  }
}
