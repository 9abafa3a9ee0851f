// Stand-in for the host's piece of a clipping drawing: a section point where a curve crosses the plane.
namespace Rhino.Geometry
{
  public class ClippingDrawingPoint : ClippingDrawingItem
  {
    internal ClippingDrawingPoint(Point3d point, DocObjects.ObjectAttributes attributes, int inputIndex, string role) : base(attributes, inputIndex, role) { Point = point; }
    public Point3d Point { get; }
    internal override BoundingBox GetBoundingBox() { return new BoundingBox(new[] { Point }); }
  }
}
