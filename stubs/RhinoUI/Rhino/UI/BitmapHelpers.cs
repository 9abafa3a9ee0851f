// Stand-in for the host's small bitmap makers (swatches, previews): the stand-in draws nothing, so each is a blank bitmap of the size asked for.
using System.Linq;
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

    /// <summary>A grey copy of the image (an icon gives a grey copy of its first frame).</summary>
    public static Image DesaturateImage(Image image)
    {
      var source = image as Bitmap ?? (image as Icon)?.Frames.FirstOrDefault()?.Bitmap;
      if (source == null) return image;
      var copy = new Bitmap(source.Width, source.Height, PixelFormat.Format32bppRgba);
      using (var data = copy.Lock())
        for (int y = 0; y < source.Height; y++)
          for (int x = 0; x < source.Width; x++)
          {
            var c = source.GetPixel(x, y);
            var grey = 0.299f * c.R + 0.587f * c.G + 0.114f * c.B;
            data.SetPixel(x, y, new Color(grey, grey, grey, c.A));
          }
      return copy;
    }
  }
}
