// Stand-in for the host's piece of a clipping drawing: the attributes it is drawn with, the input it comes from and its role.
namespace Rhino.Geometry
{
  public abstract class ClippingDrawingItem
  {
    internal ClippingDrawingItem(DocObjects.ObjectAttributes attributes, int inputIndex, string role) { Attributes = attributes; InputIndex = inputIndex; Role = role; }
    public DocObjects.ObjectAttributes Attributes { get; }
    /// <summary>The index of the input (in the drawing's inputs) the piece comes from.</summary>
    public int InputIndex { get; }
    /// <summary>What the piece is in the drawing: "Section Curves", "Visible", "Hidden", "Annotations"...</summary>
    public string Role { get; }
    internal abstract BoundingBox GetBoundingBox();
  }
}
