// Stand-in for Xfinium.Pdf's font base.
namespace Xfinium.Pdf.Graphics
{
  public abstract class PdfFont
  {
    /// <summary>The font size in points.</summary>
    public double Size { get; set; } = 12;
    public bool Underline { get; set; }
    public bool Strikethrough { get; set; }

    /// <summary>The name of the standard PDF font the text is written in.</summary>
    internal abstract string BaseFontName { get; }
    /// <summary>The width of the text at the font's size, in points.</summary>
    internal abstract double MeasureWidth(string text);
  }
}
