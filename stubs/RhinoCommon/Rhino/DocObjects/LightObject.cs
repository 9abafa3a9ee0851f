// Stand-in for the host's light object of the light table.
namespace Rhino.DocObjects
{
  public class LightObject : RhinoObject
  {
    internal LightObject() { }
    public Geometry.Light LightGeometry => (Geometry.Light)m_geometry;
    public override ModelComponentType ComponentType => ModelComponentType.RenderLight;
  }
}
