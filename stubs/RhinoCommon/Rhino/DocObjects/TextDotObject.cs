// Stand-in for the host's text dot object.
namespace Rhino.DocObjects
{
  public class TextDotObject : RhinoObject
  {
    internal TextDotObject() { }
    public Geometry.TextDot TextDotGeometry => (Geometry.TextDot)m_geometry;
  }
}
