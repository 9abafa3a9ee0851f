/*
 * Base class for the content previews drawn by the viewer. Every input and lifecycle hook here
 * does nothing, or returns Ignore, so subclasses override only what they need. Render returns
 * false by default to tell the caller nothing was drawn. The static helpers give subclasses shared
 * drawing: solid and checkerboard backgrounds, aspect-preserving image placement, downscaling of
 * oversized images, and a centred warning icon. Each helper that changes the interpolation mode
 * restores it afterwards.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Drawing.Imaging;
using System.Windows.Forms;
using Grasshopper.GUI;
using Grasshopper.GUI.Canvas;
using Grasshopper.Kernel;

namespace IOComponents.ContentViewers
{
  public class GH_PreviewContainer : IGH_ResponsiveObject, IDisposable
  {
    private RectangleF m_region = RectangleF.Empty;

    protected GH_PreviewContainer(IGH_ActiveObject owner)
    {
      Owner = owner;
    }

    public virtual void Dispose()
    {
    }

    protected IGH_ActiveObject Owner { get; private set; }

    public RectangleF Region
    {
      get
      {
        return m_region;
      }
      set
      {
        // Assigning an equal rectangle is a no-op; the region is used by subclasses to map mouse
        // positions into the preview.
        if (value == m_region)
          return;
        m_region = value;
      }
    }

    public virtual string Message { get { return string.Empty; } }

    public virtual void Attach(GH_Canvas canvas)
    {
    }

    public virtual void Detach()
    {
    }

    public virtual void Enable()
    {
    }

    public virtual void Disable()
    {
    }

    public virtual void OnSelected(bool selected)
    {
    }

    public virtual GH_ObjectResponse RespondToMouseMove(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      return GH_ObjectResponse.Ignore;
    }

    public virtual GH_ObjectResponse RespondToMouseDown(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      return GH_ObjectResponse.Ignore;
    }

    public virtual GH_ObjectResponse RespondToMouseUp(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      return GH_ObjectResponse.Ignore;
    }

    public virtual GH_ObjectResponse RespondToMouseDoubleClick(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      return GH_ObjectResponse.Ignore;
    }

    public virtual GH_ObjectResponse RespondToKeyDown(GH_Canvas sender, KeyEventArgs e)
    {
      return GH_ObjectResponse.Ignore;
    }

    public virtual GH_ObjectResponse RespondToKeyUp(GH_Canvas sender, KeyEventArgs e)
    {
      return GH_ObjectResponse.Ignore;
    }

    /// <summary>
    /// By default the preview accepts the proposed box unchanged and ignores the minimum and
    /// maximum sizes.
    /// </summary>
    public virtual SizeF LayoutSize(RectangleF box, Size minSize, Size maxSize)
    {
      return box.Size;
    }

    public virtual void Invalidate()
    {
    }

    /// <summary>
    /// Returning false tells the caller that nothing was drawn for this content.
    /// </summary>
    public virtual bool Render(Graphics G, RectangleF region, int alpha)
    {
      return false;
    }
    protected static void RenderSolidBackground(Graphics graphics, RectangleF region, int alpha, Color color)
    {
      using (SolidBrush backBrush = new SolidBrush(Color.FromArgb(alpha, color)))
      {
        graphics.FillRectangle(backBrush, region);
      }
    }

    protected static void RenderCheckerBackground(Graphics graphics, RectangleF region, int alpha)
    {
      // The centre of the region becomes the texture origin, so the checker pattern is anchored to
      // the preview and does not shift with the canvas.
      int x = Convert.ToInt32(0.5 * (region.Left + region.Right));
      int y = Convert.ToInt32(0.5 * (region.Top + region.Bottom));

      const float scale = 1.5f;
      float scaleInv = 1.0f / scale;

      Bitmap bitmap = My.Resources.Res_GUI.Alpha_Background_20x20;
      // At full opacity the shared resource bitmap is used directly; otherwise a faded copy is
      // made, with Matrix33 multiplying each pixel's alpha, e.g. alpha 128 gives about half the
      // original opacity.
      if (alpha < 255)
      {
        Bitmap adjusted = new Bitmap(bitmap.Width, bitmap.Height);

        using (Graphics temp = Graphics.FromImage(adjusted))
        {
          ColorMatrix matrix = new ColorMatrix { Matrix33 = (alpha / 255.0f) };

          using (ImageAttributes attributes = new ImageAttributes())
          {
            attributes.SetColorMatrix(matrix);
            temp.DrawImage(bitmap, new Rectangle(0, 0, adjusted.Width, adjusted.Height), 0, 0, bitmap.Width, bitmap.Height, GraphicsUnit.Pixel, attributes);
          }
        }

        bitmap = adjusted;
      }
      using (TextureBrush temp = new TextureBrush(bitmap, WrapMode.Tile))
      {
        temp.TranslateTransform(x, y);
        // Scaling by 1/1.5 draws each 20 px tile about 13.3 px wide on the canvas.
        temp.ScaleTransform(scaleInv, scaleInv);
        graphics.FillRectangle(temp, region);
      }
    }

    /// <summary>
    /// Fits the image inside the region without distorting it, then centres the leftover space on
    /// both sides. For a 200x100 region, a 400x100 image (ratio 4) becomes 200x50 at y offset 25. A
    /// 100x100 image first gets a height of 200, which is too tall, so it becomes 100x100 at x
    /// offset 50.
    /// </summary>
    internal static void RenderCenteredImage(Graphics graphics, RectangleF region, int alpha, Image image)
    {
      InterpolationMode old_mode = graphics.InterpolationMode;
      try
      {
        graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;

        using (ImageAttributes attributes = new ImageAttributes())
        {
          // Matrix33 scales the alpha channel, so the image fades along with the rest of the
          // preview.
          attributes.SetColorMatrix(new ColorMatrix { Matrix33 = alpha / 255.0f });

          float region_w = region.Width;
          float region_h = region.Height;
          float region_x = region.X;
          float region_y = region.Y;

          float image_ratio = (float)image.Width / (float)image.Height;

          float best_w;
          float best_h;

          // calculate the best width given the height of the region to fill
          best_w = region_w;
          best_h = region_w / image_ratio;
          if (best_h > region_h)
          {
            // if we don't have enough vertical space try to fill it
            best_h = region_h;
            best_w = region_h * image_ratio;
          }

          int x = (int)(region_x + (region_w - best_w) / 2.0); // center horizontally
          int y = (int)(region_y + (region_h - best_h) / 2.0); // center vertically

          graphics.DrawImage(image, new Rectangle(x, y, (int)best_w, (int)best_h), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, attributes);
        }
      }
      finally
      {
        graphics.InterpolationMode = old_mode;
      }
    }

    /// <summary>
    /// Returns the same image when it already fits. Otherwise it returns a new bitmap scaled by the
    /// smaller of the two axis ratios, and the original is disposed by the using block, so callers
    /// must not use the argument afterwards. For example, 400x200 clamped to 100x100 gives ratios
    /// 0.25 and 0.5, and the result is 100x50. Any exception during resizing yields null.
    /// </summary>
    protected static Image ClampImage(Image image, Size size)
    {
      if (image == null)
        return null;
      if (image.Width <= size.Width && image.Height <= size.Height)
        return image;

      try
      {
        using (Image originalImage = image)
        {
          float hr = (float)size.Width / (float)originalImage.Width;
          float vr = (float)size.Height / (float)originalImage.Height;
          float ratio = System.Math.Min(hr, vr);
          int newWidth = (int)(originalImage.Width * ratio);
          int newHeight = (int)(originalImage.Height * ratio);

          Bitmap img2 = new Bitmap(newWidth, newHeight);
          using (Graphics graphics = Graphics.FromImage(img2))
          {
            graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;
            graphics.DrawImage(originalImage, 0, 0, newWidth, newHeight);
          }

          return img2;
        }
      }
      catch
      {
        return null;
      }
    }

    /// <summary>
    /// Draws the 40x40 warning icon centred in the region, cut down to the region when the region
    /// is smaller than the icon.
    /// </summary>
    protected internal static void RenderWarning(Graphics graphics, RectangleF region, int alpha)
    {
      int pic_x = System.Convert.ToInt32(0.5 * (region.Left + region.Right));
      int pic_y = System.Convert.ToInt32(0.5 * (region.Top + region.Bottom));

      Rectangle warning = Rectangle.FromLTRB(pic_x - 20, pic_y - 20, pic_x + 20, pic_y + 20);
      warning = Rectangle.Intersect(warning, GH_Convert.ToRectangle(region));

      InterpolationMode old_mode = graphics.InterpolationMode;
      try
      {
        graphics.InterpolationMode = InterpolationMode.HighQualityBicubic;

        using (ImageAttributes attributes = new ImageAttributes())
        {
          attributes.SetColorMatrix(new ColorMatrix { Matrix33 = alpha / 255.0f });
          graphics.DrawImage(
            image: My.Resources.Res_SignalIcons.Warning_40x40,
            destRect: warning,
            srcX: 0,
            srcY: 0,
            srcWidth: My.Resources.Res_SignalIcons.Warning_40x40.Width,
            srcHeight: My.Resources.Res_SignalIcons.Warning_40x40.Height,
            srcUnit: GraphicsUnit.Pixel,
            imageAttr: attributes);
        }
      }
      finally
      {
        graphics.InterpolationMode = old_mode;
      }
    }

    public virtual void SetupTooltip(PointF point, GH_TooltipDisplayEventArgs e)
    {
    }

    public virtual void AppendMenuItems(ToolStripDropDown menu)
    {
    }
  }
}
