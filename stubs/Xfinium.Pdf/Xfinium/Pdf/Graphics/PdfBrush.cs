// Stand-in for Xfinium.Pdf's brush: the fill colour.
namespace Xfinium.Pdf.Graphics
{
  public class PdfBrush
  {
    public PdfBrush() : this(new PdfRgbColor(0, 0, 0)) { }
    public PdfBrush(PdfColor color) { Color = color; }

    public PdfColor Color { get; set; }
  }
}
