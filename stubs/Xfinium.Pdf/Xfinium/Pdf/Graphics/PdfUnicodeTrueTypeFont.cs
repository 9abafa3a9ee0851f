// Stand-in for Xfinium.Pdf's TrueType font: the text is written in the standard PDF face of the
// same kind (sans-serif, serif or monospaced) with its bold and italic styles; nothing is embedded.
using System;

namespace Xfinium.Pdf.Graphics
{
  public class PdfUnicodeTrueTypeFont : PdfFont
  {
    readonly string m_family;
    readonly string m_kind;

    /// <summary>
    /// The embed argument is ignored and no font data is written; the text uses a standard PDF
    /// face, unlike Xfinium.Pdf, where this font draws with the given TrueType face.
    /// </summary>
    public PdfUnicodeTrueTypeFont(System.Drawing.Font font, bool embed)
    {
      if (font == null) throw new ArgumentNullException(nameof(font));
      m_family = font.FontFamily.Name;
      Size = font.SizeInPoints;
      Bold = font.Bold;
      Italic = font.Italic;
      Underline = font.Underline;
      Strikethrough = font.Strikeout;
      var name = m_family.ToLowerInvariant();
      if (name.Contains("courier") || name.Contains("mono") || name.Contains("consol")) m_kind = "Courier";
      else if (name.Contains("times") || name.Contains("serif") && !name.Contains("sans") || name.Contains("georgia") || name.Contains("garamond")) m_kind = "Times";
      else m_kind = "Helvetica";
    }

    public bool Bold { get; set; }
    public bool Italic { get; set; }

    internal override string BaseFontName
    {
      get
      {
        if (m_kind == "Times")
          return Bold ? (Italic ? "Times-BoldItalic" : "Times-Bold") : (Italic ? "Times-Italic" : "Times-Roman");
        return m_kind + (Bold ? (Italic ? "-BoldOblique" : "-Bold") : (Italic ? "-Oblique" : ""));
      }
    }

    internal override double MeasureWidth(string text)
    {
      var style = (Bold ? System.Drawing.FontStyle.Bold : 0) | (Italic ? System.Drawing.FontStyle.Italic : 0);
      using (var font = new System.Drawing.Font(m_family, (float)Math.Max(Size, 1), style, System.Drawing.GraphicsUnit.Point))
      using (var bmp = new System.Drawing.Bitmap(1, 1))
      using (var g = System.Drawing.Graphics.FromImage(bmp))
      {
        g.PageUnit = System.Drawing.GraphicsUnit.Point;
        return g.MeasureString(text, font, int.MaxValue, System.Drawing.StringFormat.GenericTypographic).Width;
      }
    }
  }
}
