/*
 * Paints a preview tile for a two-dimensional interval as three stacked rows: the u range, the v
 * range, and the pair of lengths joined by a multiplication sign. Each row is filled with a colour
 * derived from its own magnitude, which is the u length, the v length, or their product as the
 * area. Each row also carries a centred bold label that is shrunk to fit the row width.
 */
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Types;
using System.Drawing;

namespace IOComponents.ContentViewers
{
    public class GH_Interval2DPreviewContainer : GH_PreviewContainer
    {
        private static readonly string[] Names = { "u", "v", "A" };

        private readonly UVInterval m_interval;

        public GH_Interval2DPreviewContainer(IGH_ActiveObject owner, UVInterval interval) : base(owner)
        {
            m_interval = interval;
        }

        public override string Message => "Domain²";

        public override bool Render(Graphics G, RectangleF region, int alpha)
        {
            // Each inner array supplies the two values shown in one row; row 2 pairs the u and v
            // lengths rather than interval bounds.
            double[][] numbers =
            {
                new[] {m_interval.U.T0, m_interval.U.T1},
                new[] {m_interval.V.T0, m_interval.V.T1},
                new[] {m_interval.U.Length, m_interval.V.Length}
            };
            // The colour inputs line up with the rows, so for lengths 2 and 3 the third row is
            // coloured from the area 6.
            double[] colors = {m_interval.U.Length, m_interval.V.Length, m_interval.U.Length * m_interval.V.Length};

            for (int i = 0; i < 3; i++)
            {
                var numbers_i = numbers[i];
                var region1 = region;
                // Each row is a third of the region and is offset by its index times that height.
                region1.Height /= 3;
                region1.Y += region1.Height * i;

                Color colorize = GH_NumberPreviewContainer.ToColor(colors[i]);

                using (var brush = new SolidBrush(colorize))
                {
                    G.FillRectangle(brush, region1);
                }

                if (i != 0)
                {
                    using (var pen = new Pen(Color.LightGray))
                    {
                        G.DrawLine(pen, new PointF(region1.X, region1.Y), new PointF(region1.X + region1.Width, region1.Y));
                    }
                }

                // The third row joins its values with a multiplication sign and the others with
                // To, each padded by hair spaces, giving labels of the form "u: a To b" and "A: a
                // ⨯ b".
                string label = Names[i] + ": " + GH_NumberPreviewContainer.ToString(numbers_i[0], true) + "\u200A" + (i == 2 ? "\u200A⨯\u200A" : "\u200ATo\u200A") + "\u200A" + GH_NumberPreviewContainer.ToString(numbers_i[1], true);
                using (var font = GH_FontServer.NewFont(GH_FontServer.StandardBold, region1.Height / 3.5f))
                {
                    Font scaled = null;
                    var measure = GH_FontServer.MeasureString(label, font);
                    measure.Width += 8;
                    // When the padded text is wider than the row, the point size is scaled by the
                    // ratio of row width to measured width.
                    if (measure.Width > region1.Width)
                    {
                        scaled = GH_FontServer.NewFont(font, font.SizeInPoints * region1.Width / measure.Width);
                    }

                    using (scaled)
                    {
                        // The first matrix element is the horizontal scale; crisp hinting is used
                        // only when it is exactly 1, and smooth hinting is used whenever it
                        // differs, as under zoom.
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
                            G.DrawString(label, scaled != null ? scaled : font, brush, region1, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Center));
                        }
                    }
                }
            }

            return true;
        }
    }
}
