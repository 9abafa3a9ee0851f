// Stand-in for the host's plug-in defined point object: a point object whose class the plug-in derives.
namespace Rhino.DocObjects.Custom
{
  public class CustomPointObject : PointObject
  {
    public CustomPointObject() { }
    /// <summary>A copy of the point becomes the object's geometry.</summary>
    public CustomPointObject(Geometry.Point point) { m_geometry = point?.Duplicate(); }
  }
}
