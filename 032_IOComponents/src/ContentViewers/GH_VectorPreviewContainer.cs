/*
 * Draws a vector as four stacked colored bands for X, Y, Z and length, each labeled with its name
 * and value. Render splits the region evenly, colors each band from its value with
 * GH_NumberPreviewContainer.ToColor, and formats the label with that class's ToString, shrinking
 * the font when a label would not fit.
 */
using System.Drawing;
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Rhino.Geometry;
namespace IOComponents.ContentViewers { 
    public class GH_VectorPreviewContainer : GH_PreviewContainer
    {
        /// <summary>
        /// Band labels, in the same order as the values array built in Render, so index i of one
        /// matches index i of the other.
        /// </summary>
        private static readonly string[] Names = { "X", "Y", "Z", "L" };

        private readonly Vector3d m_vector;

        public GH_VectorPreviewContainer(IGH_ActiveObject owner, Vector3d vector)
          : base(owner)
        {
            m_vector = vector;
        }

        public override string Message
        {
            get { return "Vector"; }
        }
        public override bool Render(System.Drawing.Graphics G, System.Drawing.RectangleF region, int alpha)
        {
            double[] values = new double[4] { m_vector.X, m_vector.Y, m_vector.Z, m_vector.Length };
            for (int i = 0; i < values.Length; i++)
            {
                double value = values[i];

                RectangleF rectangle = region;
                // Example: a region 100 high gives bands 25 high, and band i = 2 starts 50 below
                // the region top.
                rectangle.Height /= values.Length;
                rectangle.Y += rectangle.Height * i;

                var color = GH_NumberPreviewContainer.ToColor(value);

                using (var brush = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(alpha, color)))
                    G.FillRectangle(brush, rectangle);

                //Draw a line for all but the first item
                if (i > 0)
                {
                    using (var pen = new System.Drawing.Pen(System.Drawing.Color.LightGray))
                        G.DrawLine(pen, new System.Drawing.PointF(rectangle.X,                 rectangle.Y), 
                                         new System.Drawing.PointF(rectangle.X + rectangle.Width, rectangle.Y));
                }
                string text = Names[i] + ": " + GH_NumberPreviewContainer.ToString(value, true);

                // The font height is a fixed fraction of the band, about 7.1 for a 25-high band.
                using (var font = GH_FontServer.NewFont(GH_FontServer.StandardBold, rectangle.Height / 3.5f))
                {
                    Font scaledFont = null; //Replace font with a scaled font if needed

                    var size = GH_FontServer.MeasureString(text, font);
                    // Adds 8 of padding before the fit test. Example: text measuring 92 counts as
                    // 100, and in a band 80 wide the font is rescaled to 80/100 of its size.
                    size.Width += 8;
                    if (size.Width > rectangle.Width)
                        scaledFont = GH_FontServer.NewFont(font, font.SizeInPoints * rectangle.Width / size.Width);

                    // A using block on null does nothing, so only a scaled font created above is
                    // disposed here.
                    using (scaledFont)
                    {
                        // Crisp text only when the first transform element is exactly 1, meaning
                        // no horizontal scaling; any zoom switches to smooth text.
                        if (G.Transform.Elements[0].Equals(1f))
                            G.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText;
                        else
                            G.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText;

                        using (var brush = new System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(alpha, GH_GraphicsUtil.ForegroundColour(color, 150))))
                            G.DrawString(text, scaledFont ?? font, brush, rectangle, GH_TextRenderingConstants.StringFormat(System.Drawing.StringAlignment.Center, System.Drawing.StringAlignment.Center));
                    }
                }
            }

            return true;
        }
    }
}
