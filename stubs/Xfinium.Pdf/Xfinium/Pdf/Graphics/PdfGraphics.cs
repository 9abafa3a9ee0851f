// Stand-in for Xfinium.Pdf's page graphics: drawing calls become the page's PDF content. Coordinates
// are in points with the origin at the page's top left and y down, as in the library.
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace Xfinium.Pdf.Graphics
{
  public class PdfGraphics
  {
    readonly PdfPage m_page;
    internal readonly StringBuilder Content = new StringBuilder();
    internal readonly List<PdfFont> Fonts = new List<PdfFont>();
    internal readonly List<OptionalContent.PdfOptionalContentGroup> Groups = new List<OptionalContent.PdfOptionalContentGroup>();

    internal PdfGraphics(PdfPage page) { m_page = page; }

    public void DrawLine(PdfPen pen, double x1, double y1, double x2, double y2)
    {
      var path = new PdfPath();
      path.StartSubpath(x1, y1);
      path.AddLineTo(x2, y2);
      DrawPath(pen, null, path);
    }

    public void DrawPath(PdfPen pen, PdfPath path) { DrawPath(pen, null, path); }
    public void DrawPath(PdfBrush brush, PdfPath path) { DrawPath(null, brush, path); }

    public void DrawPath(PdfPen pen, PdfBrush brush, PdfPath path)
    {
      if (path == null || (pen == null && brush == null)) return;
      Content.Append("q\n");
      if (pen != null) Content.Append(pen.Color.ToOperator(true)).Append(' ').Append(Num(pen.Width)).Append(" w 1 J 1 j\n");
      if (brush != null) Content.Append(brush.Color.ToOperator(false)).Append('\n');
      foreach (var s in path.Segments)
      {
        var v = s.Value;
        for (int i = 0; i < v.Length; i += 2)
          Content.Append(Num(v[i])).Append(' ').Append(Num(m_page.Height - v[i + 1])).Append(' ');
        Content.Append(s.Key).Append('\n');
      }
      Content.Append(pen != null && brush != null ? "B" : pen != null ? "S" : "f").Append("\nQ\n");
    }

    /// <summary>Draws the text with its baseline starting at (x, y).</summary>
    public void DrawString(string text, PdfFont font, PdfBrush brush, double x, double y)
    {
      if (string.IsNullOrEmpty(text) || font == null || brush == null) return;
      int index = Fonts.FindIndex(f => f.BaseFontName == font.BaseFontName);
      if (index < 0) { Fonts.Add(font); index = Fonts.Count - 1; }
      Content.Append("q\n").Append(brush.Color.ToOperator(false)).Append("\nBT /F").Append(index + 1).Append(' ')
        .Append(Num(font.Size)).Append(" Tf ").Append(Num(x)).Append(' ').Append(Num(m_page.Height - y)).Append(" Td (");
      foreach (char c in text)
      {
        // Any character above code 255 is written as '?', so text outside Latin-1 is lost in this
        // stub, unlike Xfinium.Pdf's Unicode TrueType font, which can write such characters.
        char w = c > 255 ? '?' : c;
        if (w == '(' || w == ')' || w == '\\') Content.Append('\\');
        Content.Append(w);
      }
      Content.Append(") Tj ET\nQ\n");
      if (font.Underline || font.Strikethrough)
      {
        var pen = new PdfPen(brush.Color, font.Size / 16);
        double width = font.MeasureWidth(text);
        if (font.Underline) DrawLine(pen, x, y + font.Size * 0.12, x + width, y + font.Size * 0.12);
        if (font.Strikethrough) DrawLine(pen, x, y - font.Size * 0.3, x + width, y - font.Size * 0.3);
      }
    }

    /// <summary>What is drawn until the matching end belongs to the layer.</summary>
    public void BeginOptionalContentGroup(OptionalContent.PdfOptionalContentGroup group)
    {
      int index = Groups.IndexOf(group);
      if (index < 0) { Groups.Add(group); index = Groups.Count - 1; }
      Content.Append("/OC /OC").Append(index + 1).Append(" BDC\n");
    }

    public void EndOptionalContentGroup() { Content.Append("EMC\n"); }

    internal static string Num(double v) { return v.ToString("0.###", CultureInfo.InvariantCulture); }
  }
}
