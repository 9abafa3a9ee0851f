// Stand-in for Xfinium.Pdf's file writer: writes the document's pages, fonts and layers as a PDF 1.5
// file with a cross-reference table.
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using Xfinium.Pdf.Graphics.OptionalContent;

namespace Xfinium.Pdf
{
  internal class PdfFileWriter
  {
    readonly PdfFixedDocument m_document;
    readonly List<string> m_objects = new List<string>();

    internal PdfFileWriter(PdfFixedDocument document) { m_document = document; }

    int Reserve() { m_objects.Add(null); return m_objects.Count; }
    void Set(int number, string body) { m_objects[number - 1] = body; }

    internal void Write(Stream stream)
    {
      int catalog = Reserve();
      int pages = Reserve();

      var groups = new List<PdfOptionalContentGroup>();
      if (m_document.OptionalContentProperties != null) groups.AddRange(m_document.OptionalContentProperties.OptionalContentGroups);
      foreach (var page in m_document.Pages)
        foreach (var g in page.Graphics.Groups) if (!groups.Contains(g)) groups.Add(g);
      var groupNumbers = new Dictionary<PdfOptionalContentGroup, int>();
      foreach (var g in groups)
      {
        int n = Reserve();
        groupNumbers[g] = n;
        Set(n, "<< /Type /OCG /Name " + Text(g.Name ?? string.Empty) + " >>");
      }

      var fontNumbers = new Dictionary<string, int>();
      var kids = new List<int>();
      foreach (var page in m_document.Pages)
      {
        var graphics = page.Graphics;
        var resources = new StringBuilder("<< /ProcSet [/PDF /Text]");
        if (graphics.Fonts.Count > 0)
        {
          resources.Append(" /Font <<");
          for (int i = 0; i < graphics.Fonts.Count; i++)
          {
            var name = graphics.Fonts[i].BaseFontName;
            int n;
            if (!fontNumbers.TryGetValue(name, out n))
            {
              n = Reserve();
              fontNumbers[name] = n;
              Set(n, "<< /Type /Font /Subtype /Type1 /BaseFont /" + name + " /Encoding /WinAnsiEncoding >>");
            }
            resources.Append(" /F").Append(i + 1).Append(' ').Append(n).Append(" 0 R");
          }
          resources.Append(" >>");
        }
        if (graphics.Groups.Count > 0)
        {
          resources.Append(" /Properties <<");
          for (int i = 0; i < graphics.Groups.Count; i++)
            resources.Append(" /OC").Append(i + 1).Append(' ').Append(groupNumbers[graphics.Groups[i]]).Append(" 0 R");
          resources.Append(" >>");
        }
        resources.Append(" >>");

        var content = graphics.Content.ToString();
        int contents = Reserve();
        Set(contents, "<< /Length " + Latin1.GetByteCount(content) + " >>\nstream\n" + content + "\nendstream");
        int pageNumber = Reserve();
        Set(pageNumber, "<< /Type /Page /Parent " + pages + " 0 R /MediaBox [0 0 " + PdfNum(page.Width) + " " + PdfNum(page.Height) +
          "] /Resources " + resources + " /Contents " + contents + " 0 R >>");
        kids.Add(pageNumber);
      }

      Set(pages, "<< /Type /Pages /Kids [" + string.Join(" ", kids.Select(k => k + " 0 R")) + "] /Count " + kids.Count + " >>");
      var cat = new StringBuilder("<< /Type /Catalog /Pages " + pages + " 0 R");
      if (groups.Count > 0)
      {
        var all = string.Join(" ", groups.Select(g => groupNumbers[g] + " 0 R"));
        var on = string.Join(" ", groups.Where(g => g.Visible).Select(g => groupNumbers[g] + " 0 R"));
        var off = string.Join(" ", groups.Where(g => !g.Visible).Select(g => groupNumbers[g] + " 0 R"));
        cat.Append(" /OCProperties << /OCGs [").Append(all).Append("] /D << /Order [").Append(all).Append("] /ON [").Append(on)
          .Append("] /OFF [").Append(off).Append("] >> >>");
      }
      cat.Append(" >>");
      Set(catalog, cat.ToString());

      var offsets = new List<long>();
      var output = new MemoryStream();
      WriteText(output, "%PDF-1.5\n%\u00e2\u00e3\u00cf\u00d3\n");
      for (int i = 0; i < m_objects.Count; i++)
      {
        offsets.Add(output.Position);
        WriteText(output, (i + 1) + " 0 obj\n" + m_objects[i] + "\nendobj\n");
      }
      long xref = output.Position;
      var sb = new StringBuilder();
      sb.Append("xref\n0 ").Append(m_objects.Count + 1).Append("\n0000000000 65535 f \n");
      foreach (var o in offsets) sb.Append(o.ToString("0000000000")).Append(" 00000 n \n");
      sb.Append("trailer\n<< /Size ").Append(m_objects.Count + 1).Append(" /Root ").Append(catalog).Append(" 0 R >>\nstartxref\n")
        .Append(xref).Append("\n%%EOF\n");
      WriteText(output, sb.ToString());
      output.Position = 0;
      output.CopyTo(stream);
    }

    static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

    static void WriteText(Stream stream, string text)
    {
      var bytes = Latin1.GetBytes(text);
      stream.Write(bytes, 0, bytes.Length);
    }

    static string PdfNum(double v) { return Graphics.PdfGraphics.Num(v); }

    /// <summary>A PDF text string: Latin-1 in parentheses, or UTF-16 in hex when it holds other characters.</summary>
    static string Text(string s)
    {
      if (s.All(c => c < 256))
        return "(" + s.Replace("\\", "\\\\").Replace("(", "\\(").Replace(")", "\\)") + ")";
      var hex = new StringBuilder("<FEFF");
      foreach (var b in Encoding.BigEndianUnicode.GetBytes(s)) hex.Append(b.ToString("X2"));
      return hex.Append('>').ToString();
    }
  }
}
