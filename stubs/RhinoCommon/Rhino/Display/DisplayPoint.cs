// Stand-in for the host's display point: a location with optional colours.
using System.Drawing;

namespace Rhino.Display
{
  public class DisplayPoint
  {
    public DisplayPoint(Geometry.Point3d location) { Location = location; }
    public DisplayPoint(Geometry.Point3d location, Color color) { Location = location; Color = color; }
    public Geometry.Point3d Location { get; set; }
    public Color Color { get; set; } = Color.Empty;
    public Color StrokeColor { get; set; } = Color.Empty;
    public DisplayPointAttributes Attributes { get; private set; }
    /// <summary>A copy of the point with the display settings.</summary>
    public DisplayPoint WithAttributes(DisplayPointAttributes attributes)
    {
      return new DisplayPoint(Location, Color) { StrokeColor = StrokeColor, Attributes = attributes == null ? null : new DisplayPointAttributes(attributes) };
    }
  }
}
