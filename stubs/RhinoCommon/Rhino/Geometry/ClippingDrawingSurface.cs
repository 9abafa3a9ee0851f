// Stand-in for the host's piece of a clipping drawing: a section surface.
namespace Rhino.Geometry
{
  public class ClippingDrawingSurface : ClippingDrawingItem
  {
    internal ClippingDrawingSurface(Brep brep, DocObjects.ObjectAttributes attributes, int inputIndex, string role) : base(attributes, inputIndex, role) { Brep = brep; }
    public Brep Brep { get; }
    internal override BoundingBox GetBoundingBox() { return Brep.GetBoundingBox(true); }
  }
}
