// Stand-in for Xfinium.Pdf's pen: the stroke colour and width.
namespace Xfinium.Pdf.Graphics
{
  public class PdfPen
  {
    public PdfPen() : this(new PdfRgbColor(0, 0, 0), 1) { }
    public PdfPen(PdfColor color, double width) { Color = color; Width = width; }

    public PdfColor Color { get; set; }
    public double Width { get; set; }
  }
}
