/*
 * Previews a model layer as a swatch of its display colour laid over a checkerboard, and captions
 * the swatch with the layer path. When the display colour is not a ModelColor, only the
 * checkerboard is drawn.
 */
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros.Model;
using System;
using System.Drawing;

namespace IOComponents.ContentViewers
{
    public class GH_LayerPreviewContainer : GH_PreviewContainer
    {
        private readonly ModelLayer m_layer;

        public GH_LayerPreviewContainer(IGH_ActiveObject owner, ModelLayer layer) : base(owner)
        {
            m_layer = layer;
        }

        public override string Message => (string)m_layer.Path;

        public override bool Render(Graphics graphics, RectangleF region, int alpha)
        {
            RenderCheckerBackground(graphics, region, alpha);
            if (m_layer.DisplayColor is Grasshopper.Rhinoceros.ModelColor displayColor)
            {
                System.Drawing.Color color = (System.Drawing.Color)displayColor;
                // The colour's own alpha is scaled by the tile opacity, so alpha 200 at opacity
                // 128 becomes round(200 × 0.502) = 100.
                float clampedToOpacity = alpha / 255f;
                using (var brush = new SolidBrush(Color.FromArgb((int)Math.Round(color.A * clampedToOpacity), color)))
                {
                    graphics.FillRectangle(brush, region);
                }
            }

            return true;
        }
    }
}
