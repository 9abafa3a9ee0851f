/*
 * Draws the gallery on the canvas as a box sized to the owner's current image, with no wire grips,
 * and opens the settings dialog on a left double-click. Creating these attributes starts the
 * owner's image cycle.
 */
using Grasshopper.Kernel;
using Grasshopper.Kernel.Attributes;
using Grasshopper.GUI.Canvas;
using Grasshopper.GUI;
using System.Drawing;

namespace CurveComponents
{
  public class ImageGalleryAttributes : GH_Attributes<ImageGallery>
  {
    GH_Capsule m_box;
    /// <summary>
    /// Constructing the attributes is what starts the timer and requests the first image.
    /// </summary>
    public ImageGalleryAttributes(ImageGallery owner) : base(owner)
    {
      owner.StartTimer();
      owner.NextImage();
    }

    public override bool HasInputGrip
    {
      get { return false; }
    }

    public override bool HasOutputGrip
    {
      get { return false; }
    }

    /// <summary>
    /// The capsule is cached at the old bounds, so it is discarded here and rebuilt in
    /// PrepareForRender.
    /// </summary>
    public override void ExpireLayout()
    {
      base.ExpireLayout();
      if (m_box != null)
      {
        m_box.Dispose();
        m_box = null;
      }
    }

    protected override void Layout()
    {
      // Placeholder size when no image is available; otherwise the image size plus a 4 pixel
      // border on each side, e.g. 200 by 150 gives 208 by 158.
      Size size = new Size(100, 100);
      Bitmap img = Owner.Image;
      if (img != null)
      {
        size = new Size(img.Width, img.Height);
        size.Width += 8;
        size.Height += 8;
      }

      Bounds = new RectangleF(Pivot, size);
    }

    public override GH_ObjectResponse RespondToMouseDoubleClick(GH_Canvas sender, GH_CanvasMouseEvent e)
    {
      if (e.Button == System.Windows.Forms.MouseButtons.Left)
      {
        Owner.ShowEditor();
        return GH_ObjectResponse.Handled;
      }

      return base.RespondToMouseDoubleClick(sender, e);
    }

    protected override void PrepareForRender(GH_Canvas canvas)
    {
      if (m_box == null)
        m_box = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Hidden);
    }

    protected override void Render(GH_Canvas canvas, Graphics graphics, GH_CanvasChannel channel)
    {
      // Everything is drawn in the wires channel.
      if (channel == GH_CanvasChannel.Wires)
      {
        m_box.Render(graphics, Selected, false, true);

        Rectangle r = GH_Convert.ToRectangle(Bounds);
        // Shrinking by 4 on each side undoes the layout padding, so the image is drawn at its own
        // size.
        r.Inflate(-4, -4);

        Bitmap img = Owner.Image;
        // Without an image, a white frame with the component icon is drawn instead.
        if (img == null)
        {
          graphics.FillRectangle(Brushes.White, r);
          m_box.RenderEngine.RenderIcon(graphics, Owner.Icon_24x24, 0, 0);
          graphics.DrawRectangle(Pens.Black, r);
          return;
        }

        // The previous interpolation mode is restored so that later drawing is unaffected.
        System.Drawing.Drawing2D.InterpolationMode oldmode = graphics.InterpolationMode;
        graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
        graphics.DrawImage(img, r);
        graphics.DrawRectangle(Pens.Black, r);
        graphics.InterpolationMode = oldmode;
      }

    }
  }
}
