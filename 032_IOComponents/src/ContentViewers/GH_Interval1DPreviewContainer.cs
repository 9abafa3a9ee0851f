/*
 * Paints a preview tile for a one-dimensional interval as two stacked rows: the upper row shows
 * the start and end values, and the lower row shows the length. Both rows share a fill colour that
 * GH_NumberPreviewContainer.ToColor derives from the interval length. Each label uses a bold font
 * sized from the row height, and the font is shrunk when the label would overflow the row width.
 */
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;
using Rhino.Geometry;
using System.Drawing;

namespace IOComponents.ContentViewers
{
    public class GH_Interval1DPreviewContainer : GH_PreviewContainer
    {
        /// <summary>
        /// Row prefixes, indexed by the loop counter in Render: index 0 labels the start/end row
        /// and index 1 labels the length row.
        /// </summary>
        private static readonly string[] Names = { "t", "L" };

        private readonly Interval m_interval;

        public GH_Interval1DPreviewContainer(IGH_ActiveObject owner, Interval interval) : base(owner)
        {
            m_interval = interval;
        }

        public override string Message => "Domain";

        public override bool Render(Graphics G, RectangleF region, int alpha)
        {
            for (int i = 0; i < 2; i++)
            {
                var row = region;
                // Each row takes half the region, so for a region 40 high, row 0 spans Y to Y+20
                // and row 1 spans Y+20 to Y+40.
                row.Height /= 2;
                row.Y += row.Height * i;
                Color colorize = GH_NumberPreviewContainer.ToColor(m_interval.Length);

                using (var brush = new SolidBrush(Color.FromArgb(alpha, colorize)))
                {
                    G.FillRectangle(brush, row);
                }

                // The separator is drawn only along the top edge of the second row, so it marks
                // just the boundary between the two rows.
                if (i != 0)
                {
                    using (var pen = new Pen(Color.LightGray))
                    {
                        G.DrawLine(pen, new PointF(row.X, row.Y), new PointF(row.X + row.Width, row.Y));
                    }
                }

                string label = i == 0
                    ? Names[i] + ": " + GH_NumberPreviewContainer.ToString(m_interval.T0, true) + "\u200A" + "To" + "\u200A" + GH_NumberPreviewContainer.ToString(m_interval.T1, true)
                    : Names[i] + ": " + GH_NumberPreviewContainer.ToString(m_interval.Length, true);
                // The font height is a fraction of the row height, so a row 35 high starts from a
                // 10-point font.
                using (var font = GH_FontServer.NewFont(GH_FontServer.StandardBold, row.Height / 3.5f))
                {
                    Font scaled = null;
                    var measure = GH_FontServer.MeasureString(label, font);
                    // Adding 8 keeps the text off the row edges; if a 100-wide row measures 120 +
                    // 8 = 128, the font size is multiplied by 100 / 128.
                    measure.Width += 8;
                    if (measure.Width > row.Width)
                    {
                        scaled = GH_FontServer.NewFont(font, font.SizeInPoints * row.Width / measure.Width);
                    }

                    // A using block on a null reference does nothing, so the unscaled case needs
                    // no separate branch.
                    using (scaled)
                    {
                        if (G.Transform.Elements[0].Equals(1f))
                        {
                            G.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText;
                        }
                        else
                        {
                            G.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText;
                        }

                        using (var brush = new SolidBrush(Color.FromArgb(alpha, GH_GraphicsUtil.ForegroundColour(colorize, 150))))
                        {
                            G.DrawString(label, scaled != null ? scaled : font, brush, row, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Center));
                        }
                    }
                }
            }

            return true;
        }
    }
}
