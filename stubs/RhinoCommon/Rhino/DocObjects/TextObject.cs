// Stand-in for the host's text document object.
namespace Rhino.DocObjects
{
  public class TextObject : AnnotationObjectBase
  {
    internal TextObject() { }
    public Geometry.TextEntity TextGeometry => m_geometry as Geometry.TextEntity;
    /// <summary>True for a text added as a geometric tolerance (feature control frame).</summary>
    public bool IsGeometricTolerance { get; internal set; }
  }
}
