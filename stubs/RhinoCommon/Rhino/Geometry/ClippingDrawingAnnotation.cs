// Stand-in for the host's piece of a clipping drawing: an annotation or text dot laid on the plane.
namespace Rhino.Geometry
{
  public class ClippingDrawingAnnotation : ClippingDrawingItem
  {
    internal ClippingDrawingAnnotation(GeometryBase annotation, DocObjects.ObjectAttributes attributes, int inputIndex, string role) : base(attributes, inputIndex, role) { Annotation = annotation; }
    public GeometryBase Annotation { get; }
    internal override BoundingBox GetBoundingBox() { return Annotation.GetBoundingBox(true); }
  }
}
