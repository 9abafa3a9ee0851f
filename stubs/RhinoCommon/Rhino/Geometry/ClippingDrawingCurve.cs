// Stand-in for the host's piece of a clipping drawing: a section or background curve.
namespace Rhino.Geometry
{
  public class ClippingDrawingCurve : ClippingDrawingItem
  {
    internal ClippingDrawingCurve(Curve curve, DocObjects.ObjectAttributes attributes, int inputIndex, string role) : base(attributes, inputIndex, role) { Curve = curve; }
    public Curve Curve { get; }
    internal override BoundingBox GetBoundingBox() { return Curve.GetBoundingBox(true); }
  }
}
