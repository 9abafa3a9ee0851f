// Stand-in for the host's choice of where a clipping drawing's objects take their attributes from.
namespace Rhino.Geometry
{
  public enum ClippingDrawingAttributesSource
  {
    /// <summary>A copy of each input object's attributes.</summary>
    FromInputObjects = 0,
    /// <summary>Attributes by layer, on the layers the caller makes for the drawing.</summary>
    FromOutputLayers = 1,
    /// <summary>A copy of each input object's attributes, on its own layer.</summary>
    FromSourceLayers = 2
  }
}
