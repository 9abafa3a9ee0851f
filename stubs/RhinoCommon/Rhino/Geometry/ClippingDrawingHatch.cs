// Stand-in for the host's piece of a clipping drawing: a section hatch.
namespace Rhino.Geometry
{
  public class ClippingDrawingHatch : ClippingDrawingItem
  {
    internal ClippingDrawingHatch(Hatch hatch, DocObjects.ObjectAttributes attributes, int inputIndex, string role) : base(attributes, inputIndex, role) { Hatch = hatch; }
    public Hatch Hatch { get; }
    internal override BoundingBox GetBoundingBox() { return Hatch.GetBoundingBox(true); }
  }
}
