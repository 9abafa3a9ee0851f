/*
 * Previews one point as stacked horizontal bands, one per coordinate, with the Z band left out
 * when Z is exactly zero. Each band is filled with the colour GH_NumberPreviewContainer gives its
 * value and labelled "X: …", "Y: …" or "Z: …". The label font is derived from the band height and
 * shrunk when the text would not fit.
 */
using System;
using System.Drawing;
using System.Runtime.CompilerServices;
using Grasshopper;
using Grasshopper.GUI;
using Grasshopper.Kernel;
using Grasshopper.Kernel.Special;
using Grasshopper.Rhinoceros.Render;
using Rhino.Geometry;
using GH_IO.Serialization;

namespace IOComponents.ContentViewers
{
  public class GH_PointPreviewContainer : GH_PreviewContainer
  {
    readonly Point3d m_point;
    private static readonly string[] Names = { "X", "Y", "Z" };

    public GH_PointPreviewContainer(IGH_ActiveObject owner, Point3d point) :
      base(owner)
    {
      m_point = point;
    }

    public override string Message { get { return "Point"; } }

    public override bool Render(Graphics G, RectangleF region, int alpha)
    {
      // For example (3, 4, 0) draws two bands, X and Y, each half the region height, while (3, 4,
      // 1) draws three bands of one third.
      int count = m_point.Z == 0 ? 2 : 3;
      for (int i = 0; i < count; i++)
      {
        double item = m_point[i];

        RectangleF box = region;
        box.Height /= count;
        box.Y += box.Height * i;

        Color c = GH_NumberPreviewContainer.ToColor(item);
        using (SolidBrush B = new SolidBrush(Color.FromArgb(alpha, c)))
        {
          G.FillRectangle(B, box);
        }
        // A light gray line on the top edge of every band after the first separates the
        // coordinates.
        if (i != 0)
        {
          using (Pen P = new Pen(Color.LightGray))
            G.DrawLine(P, new PointF(box.X, box.Y), new PointF(box.X + box.Width, box.Y));
        }

        string str = Names[i] + ": " + GH_NumberPreviewContainer.ToString(item, true);

        // The font is a fixed fraction of the band height, so taller regions give larger labels.
        using (Font font = GH_FontServer.NewFont(GH_FontServer.StandardBold, box.Height / 3.5f))
        {
          Font font_extended = null;
          SizeF ext = GH_FontServer.MeasureString(str, font);
          ext.Width += 8;
          if (ext.Width > box.Width)
          {
            // The point size is scaled by the available-to-needed width ratio; the measured width
            // includes an 8 px margin, so a label measuring 192 px (200 with the margin) in a 100
            // px band gets half the font size.
            font_extended = GH_FontServer.NewFont(font, (font.SizeInPoints * box.Width) / ext.Width);
          }
          using (font_extended)
          {
            // The first transform element is 1 when the canvas is not zoomed horizontally, and
            // only then is crisp text used.
            if (G.Transform.Elements[0].Equals(1.0f))
            {
              G.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText;
            }
            else
            {
              G.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText;
            }
            using (SolidBrush b = new SolidBrush(Color.FromArgb(alpha, GH_GraphicsUtil.ForegroundColour(c, 150))))
              G.DrawString(str, font_extended ?? font, b, box, GH_TextRenderingConstants.StringFormat(StringAlignment.Center, StringAlignment.Center));
          }
        }
      }
      return true;
    }
  }
}
