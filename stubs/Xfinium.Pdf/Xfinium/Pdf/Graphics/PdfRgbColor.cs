// Stand-in for Xfinium.Pdf's RGB colour.
using System.Globalization;

namespace Xfinium.Pdf.Graphics
{
  public class PdfRgbColor : PdfColor
  {
    public PdfRgbColor() { }
    public PdfRgbColor(byte r, byte g, byte b) { R = r; G = g; B = b; }

    public byte R { get; set; }
    public byte G { get; set; }
    public byte B { get; set; }

    internal override string ToOperator(bool stroke)
    {
      return string.Format(CultureInfo.InvariantCulture, "{0:0.###} {1:0.###} {2:0.###} {3}", R / 255.0, G / 255.0, B / 255.0, stroke ? "RG" : "rg");
    }
  }
}
