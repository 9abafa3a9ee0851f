// Stand-in for Xfinium.Pdf's page: a size in points and the graphics drawn on it.
namespace Xfinium.Pdf
{
  public class PdfPage
  {
    public PdfPage()
    {
      Width = 612;
      Height = 792;
      Graphics = new Graphics.PdfGraphics(this);
    }

    public double Width { get; set; }
    public double Height { get; set; }
    public Graphics.PdfGraphics Graphics { get; }
  }
}
