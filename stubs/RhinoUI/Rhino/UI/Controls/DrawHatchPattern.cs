// Stand-in for the host's hatch pattern preview control: draws the pattern's lines over its area.
using Eto.Drawing;
using Eto.Forms;
using Rhino.DocObjects;

namespace Rhino.UI.Controls
{
  public class DrawHatchPattern : Drawable
  {
    public DrawHatchPattern(HatchPattern hatchPattern)
    {
      HatchPattern = hatchPattern;
      Paint += (s, e) =>
      {
        if (HatchPattern == null) return;
        var size = Size;
        if (HatchPattern.FillType == HatchPatternFillType.Solid) { e.Graphics.FillRectangle(Colors.Black, 0, 0, size.Width, size.Height); return; }
        foreach (var line in HatchPattern.CreatePreviewGeometry(size.Width, size.Height, 0))
          e.Graphics.DrawLine(Colors.Black, (float)line.From.X, (float)line.From.Y, (float)line.To.X, (float)line.To.Y);
      };
    }

    public HatchPattern HatchPattern { get; }
  }
}
