/*
 * Caches one generated preview image and draws it centered in the preview region. GetImage scales
 * the requested size for screen DPI, discards a cached image whose size no longer matches, and
 * asks the subclass's CreateImage for a new one. Once CreateImage has returned null, m_failed
 * stays set and later calls do not retry. Render returns false when no image is available, so the
 * caller can draw something else.
 */
using System;
using System.Drawing;
using Grasshopper.Kernel;

namespace IOComponents.ContentViewers
{
  public abstract class GH_ImagePreviewContainer : GH_PreviewContainer
  {
    private bool m_failed;
    private Image _Image;

    protected GH_ImagePreviewContainer(IGH_ActiveObject owner)
      : base(owner)
    { }

    public override void Dispose()
    {
      // Clears the field first, then the using block disposes the old image when it exits.
      using (_Image)
        _Image = null;
    }

    protected Image Image
    {
      get
      {
        return _Image;
      }
      set
      {
        // Assigning the image already held must not dispose it; subclasses such as the render
        // content viewer set Image inside CreateImage and then return it.
        if (ReferenceEquals(_Image, value))
          return;
        _Image?.Dispose();
        _Image = value;
      }
    }

    private bool HasValidImage(Size size)
    {
      if (Image == null)
        return false;
      if (Image.Size != size)
        return false;
      return true;
    }

    protected Image GetImage(Graphics graphics, Size size)
    {
      // The pixel size is doubled and multiplied by the whole DPI factor, e.g. a 100 px region
      // gives 200 px at 96 or 144 DPI (the floor of 1.5 is 1) and 400 px at 192 DPI.
      size.Width = (int)(size.Width * 2.0 * Math.Floor(graphics.DpiX / 96f));
      size.Height = (int)(size.Height * 2.0 * Math.Floor(graphics.DpiY / 96f));

      if (!HasValidImage(size)) { Image = null; }

      if (Image == null && !m_failed)
      {
        // Set before the call, so an exception thrown by CreateImage leaves the container marked
        // as failed.
        m_failed = true;
        Image = CreateImage(size);
        m_failed = Image == null;
      }

      return Image;
    }

    public override void Invalidate()
    {
      using (Image)
        Image = null;
    }

    public override bool Render(Graphics graphics, RectangleF region, int alpha)
    {
      Image image = GetImage(graphics, GH_Convert.ToSize(region.Size));
      if (image != null)
      {
        RenderCenteredImage(graphics, region, alpha, image);
        return true;
      }
      else
      {
        return false;
      }
    }

    protected abstract Image CreateImage(Size size);
  }
}
