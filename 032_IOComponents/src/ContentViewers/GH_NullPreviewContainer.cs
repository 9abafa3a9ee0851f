/*
 * Renders a placeholder tile labelled "Null", filled with random grey noise that is drawn afresh
 * on every render.
 */
using Grasshopper;
using Grasshopper.Kernel;
using System;
using System.Drawing;

namespace IOComponents.ContentViewers
{
  public class GH_NullPreviewContainer : GH_PreviewContainer
  {
    public GH_NullPreviewContainer(IGH_ActiveObject owner) : base(owner)
    {
    }

    public override string Message
    {
      get { return "Null"; }
    }

    public override bool Render(Graphics G, RectangleF region, int alpha)
    {
      DrawTvNoise(G, region);
      return false;
    }

    /// <summary>
    /// Shared by every instance, so all null tiles draw from one random sequence.
    /// </summary>
    static readonly Random rng = new Random();
    /// <summary>
    /// Fills the area with squares of blockSize, each a random grey. Edge blocks can overrun the
    /// area by up to blockSize - 1 pixels: a 10×7 area with size 2 gives 5×4 blocks, and the last
    /// row ends at 8.
    /// </summary>
    public static void DrawTvNoise(Graphics g, RectangleF area, int blockSize = 2)
    {
      var endx = area.X + area.Width;
      var endy = area.Y + area.Height;

      for (var y = area.Y; y < endy; y += blockSize)
      {
        for (var x = area.X; x < endx; x += blockSize)
        {
          var rand = (byte)rng.Next(256);

          using (var b = new SolidBrush(Color.FromArgb(rand, rand, rand)))
            g.FillRectangle(b, x, y, blockSize, blockSize);
        }
      }
    }
  }
}
