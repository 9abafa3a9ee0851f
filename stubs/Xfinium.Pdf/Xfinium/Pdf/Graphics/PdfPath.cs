// Stand-in for Xfinium.Pdf's path: subpaths of lines and ellipses, in page coordinates (origin top
// left, y down).
using System.Collections.Generic;

namespace Xfinium.Pdf.Graphics
{
  public class PdfPath
  {
    /// <summary>'m' move, 'l' line, 'c' curve (three points), 'h' close.</summary>
    internal readonly List<KeyValuePair<char, double[]>> Segments = new List<KeyValuePair<char, double[]>>();

    public void StartSubpath(double x, double y) { Segments.Add(new KeyValuePair<char, double[]>('m', new[] { x, y })); }
    public void AddLineTo(double x, double y) { Segments.Add(new KeyValuePair<char, double[]>('l', new[] { x, y })); }
    public void CloseSubpath() { Segments.Add(new KeyValuePair<char, double[]>('h', new double[0])); }

    /// <summary>An ellipse in the rectangle, as four Bezier arcs.</summary>
    public void AddEllipse(double x, double y, double width, double height)
    {
      const double k = 0.5522847498;
      double rx = width / 2, ry = height / 2, cx = x + rx, cy = y + ry;
      StartSubpath(cx + rx, cy);
      Curve(cx + rx, cy + k * ry, cx + k * rx, cy + ry, cx, cy + ry);
      Curve(cx - k * rx, cy + ry, cx - rx, cy + k * ry, cx - rx, cy);
      Curve(cx - rx, cy - k * ry, cx - k * rx, cy - ry, cx, cy - ry);
      Curve(cx + k * rx, cy - ry, cx + rx, cy - k * ry, cx + rx, cy);
      CloseSubpath();
    }

    void Curve(params double[] xy) { Segments.Add(new KeyValuePair<char, double[]>('c', xy)); }
  }
}
