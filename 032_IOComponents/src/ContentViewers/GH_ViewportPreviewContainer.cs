/*
 * Previews a Rhino model viewport as an image by capturing the view into a bitmap of the requested
 * size. CreateImage builds a temporary RhinoViewport with the same projection and a chosen display
 * mode, loads it into a capture settings object kept on the instance, then sets the capture
 * options and renders.
 */
using System;
using System.Drawing;
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Display;
using Rhino;
using Rhino.Display;
using Rhino.DocObjects;
using Rhino.Geometry;
namespace IOComponents.ContentViewers {
    public class GH_ViewportPreviewContainer : GH_ImagePreviewContainer
    {

        private readonly ModelViewport m_viewport;
        private Rhino.Display.ViewCaptureSettings CaptureSettings = new Rhino.Display.ViewCaptureSettings();
        public GH_ViewportPreviewContainer(IGH_ActiveObject owner, ModelViewport viewport) : base(owner)
        {
            m_viewport = viewport;
        }

        public override string Message
        {
            get
            {
                // Empty text instead of null when no viewport was given.
                return m_viewport?.Path ?? string.Empty;
            }
        }

        protected override Image CreateImage(Size size)
        {
            if (!m_viewport.IsValid || !m_viewport.View.IsValid)
                return null;

            using (var viewport = new RhinoViewport())
            {
                // Resolves the display mode against the active document; with no display mode
                // Guid.Empty is looked up, and a missing result falls back to Shaded below.
                var display = DisplayModeDescription.GetDisplayMode(m_viewport.DisplayMode?.RuntimeId(RhinoDoc.ActiveDoc) ?? Guid.Empty);

                // Modes that use a realtime display engine are replaced with the Rendered mode.
                if (display != null && display.DisplayAttributes.RealtimeDisplayId != Guid.Empty)
                    display = DisplayModeDescription.GetDisplayMode(DisplayModeDescription.RenderedId);

                viewport.DisplayMode = display ?? DisplayModeDescription.GetDisplayMode(DisplayModeDescription.ShadedId);

                using (var info = m_viewport.View.ToViewportInfo())
                    viewport.SetViewProjection(info, false);

                CaptureSettings.SetViewport(viewport);
            }

            CaptureSettings.Resolution = 96.0; // Resolution in pixels per inch.
            // The layout rectangle spans the whole requested size, so the capture fills the image.
            CaptureSettings.SetLayout(size, new Rectangle(0, 0, size.Width, size.Height));
            CaptureSettings.RasterMode = true;
            CaptureSettings.DrawGrid = false;
            CaptureSettings.DrawAxis = false;
            CaptureSettings.DrawMargins = true;
            CaptureSettings.DrawClippingPlanes = true;
            CaptureSettings.DrawBackground = true;
            CaptureSettings.ApplyDisplayModeThicknessScales = true;

            return ViewCapture.CaptureToBitmap(CaptureSettings);
        }
    } 
}
