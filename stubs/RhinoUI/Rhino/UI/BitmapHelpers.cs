// Stand-in for the host's small bitmap makers (swatches, previews): the stand-in draws nothing, so each is a blank bitmap of the size asked for.
using Eto.Drawing;
using Rhino.DocObjects;

namespace Rhino.UI
{
  public static class BitmapHelpers
  {
    static Bitmap Blank(Size size) => new Bitmap(System.Math.Max(1, size.Width), System.Math.Max(1, size.Height), PixelFormat.Format32bppRgba);

    /// <summary>A preview of the hatch pattern in the colours (blank: previews are not drawn).</summary>
    public static Bitmap GetHatchPreviewBmp(Size size, Color lineColor, Color borderColor, HatchPattern hatchPattern) => Blank(size);

    /// <summary>A diamond swatch in the fill colour with the border colour (blank: swatches are not drawn).</summary>
    public static Bitmap DrawDiamond(Size size, Color fill, Color border) => Blank(size);
  }
}
