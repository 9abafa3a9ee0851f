/*
 * Renders a tile image of a stored model view. On each request CreateImage builds a temporary
 * Rhino viewport from the view's viewport info and the owner's display mode, hands it to reusable
 * capture settings and rasterises the result. The owner's grid flag controls both the grid and the
 * axes.
 */
using Grasshopper;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Display;
using Rhino.Display;
using System.Drawing;

namespace IOComponents.ContentViewers
{
  public class GH_ModelViewPreviewContainer : GH_ImagePreviewContainer
  {
    ViewCaptureSettings CaptureSettings = new ViewCaptureSettings();

    public GH_ModelViewPreviewContainer(IGH_ActiveObject owner, ModelView view) : base(owner)
    {
      m_view = view;
    }

    public override void Dispose()
    {
      CaptureSettings?.Dispose();
      CaptureSettings = null;

      base.Dispose();
    }

    public override string Message
    {
      get { return m_view?.Title ?? string.Empty; }
    }

    /// <summary>
    /// Supplies the title shown as Message and the camera for every capture.
    /// </summary>
    readonly ModelView m_view;

    protected override Image CreateImage(Size size)
    {
      // An invalid view yields no image instead of a capture.
      if (!m_view.IsValid)
        return null;

      // The viewport is rebuilt for every capture, so a change to the owner's display mode shows
      // up in the next image; an unknown mode id falls back to Shaded.
      using (var vp = new RhinoViewport())
      {
        var mode = DisplayModeDescription.GetDisplayMode((Owner as ContentViewer).DisplayModeId);
        vp.DisplayMode = mode ?? DisplayModeDescription.GetDisplayMode(DisplayModeDescription.ShadedId);

        using (var info = m_view.ToViewportInfo())
          vp.SetViewProjection(info, false);

        CaptureSettings.SetViewport(vp);
      }

      CaptureSettings.Resolution = 96.0;
      CaptureSettings.SetLayout(size, new Rectangle(0, 0, size.Width, size.Height));
      CaptureSettings.RasterMode = true;

      CaptureSettings.DrawGrid = (Owner as ContentViewer).DrawGrid;
      CaptureSettings.DrawAxis = (Owner as ContentViewer).DrawGrid;

      CaptureSettings.DrawMargins = true;
      CaptureSettings.DrawClippingPlanes = true;

      CaptureSettings.DrawBackground = true;

      CaptureSettings.ApplyDisplayModeThicknessScales = true;

      return ViewCapture.CaptureToBitmap(CaptureSettings);
    }
  }
}
