// Stand-in for the host's point display settings; unset values follow the display mode.
using System.Drawing;

namespace Rhino.Display
{
  public class DisplayPointAttributes
  {
    public DisplayPointAttributes() { }
    public DisplayPointAttributes(DisplayPointAttributes other)
    {
      if (other == null) return;
      PointStyle = other.PointStyle; Diameter = other.Diameter; StrokeWidth = other.StrokeWidth; StrokeColor = other.StrokeColor;
      FillColor = other.FillColor; SecondaryFillColor = other.SecondaryFillColor; RotationRadians = other.RotationRadians; AutoScaleForDpi = other.AutoScaleForDpi;
    }
    public PointStyle? PointStyle { get; set; }
    public float? Diameter { get; set; }
    public float? StrokeWidth { get; set; }
    public Color? StrokeColor { get; set; }
    public Color? FillColor { get; set; }
    public Color? SecondaryFillColor { get; set; }
    public float? RotationRadians { get; set; }
    public bool? AutoScaleForDpi { get; set; }
  }
}
