// Stand-in for the host's plug-in defined curve object: a curve object whose class the plug-in derives.
namespace Rhino.DocObjects.Custom
{
  public class CustomCurveObject : CurveObject
  {
    public CustomCurveObject() { }
    /// <summary>A copy of the curve becomes the object's geometry.</summary>
    public CustomCurveObject(Geometry.Curve curve) { m_geometry = curve?.DuplicateCurve(); }
  }
}
