using System.Drawing;
using Grasshopper.Kernel;
using Grasshopper.Rhinoceros;

namespace IOComponents.ContentViewers
{
  /// <summary>
  /// Preview of a font: its name written in the font itself on a white tile.
  /// </summary>
  public class GH_FontPreviewContainer : GH_PreviewContainer
  {
    private readonly ModelFont m_font;

    public GH_FontPreviewContainer(IGH_ActiveObject owner, ModelFont font) : base(owner)
    {
      m_font = font;
    }

    public override string Message { get { return m_font.DisplayName; } }

    public override bool Render(Graphics G, RectangleF region, int alpha)
    {
      RenderSolidBackground(G, region, alpha, Color.White);
      // The text takes a sixth of the tile height.
      using (var font = m_font.ToFont(System.Math.Max(1f, region.Height / 6f), GraphicsUnit.Pixel))
      {
        if (font == null)
          return false;
        using (var brush = new SolidBrush(Color.FromArgb(alpha, Color.Black)))
        using (var format = new StringFormat { Alignment = StringAlignment.Center, LineAlignment = StringAlignment.Center })
          G.DrawString(m_font.FamilyName, font, brush, region, format);
      }
      return true;
    }
  }
}
