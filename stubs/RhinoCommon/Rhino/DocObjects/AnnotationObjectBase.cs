// Stand-in for the host's annotation document object.
namespace Rhino.DocObjects
{
  public class AnnotationObjectBase : RhinoObject
  {
    internal AnnotationObjectBase() { }
    public Geometry.AnnotationBase AnnotationGeometry => Geometry as Geometry.AnnotationBase;
    /// <summary>The document style the annotation follows.</summary>
    public DimensionStyle AnnotationStyle => AnnotationGeometry == null ? null : Document?.DimStyles.FindId(AnnotationGeometry.DimensionStyleId);
  }
}
