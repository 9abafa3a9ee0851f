// Stand-in for the host's text layout: the outlines of text in a font, from the system's font renderer.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Rhino.Geometry
{
  internal static class TextOutlines
  {
    // A capital letter's height in parts of the font size.
    const double CapHeight = 0.7;

    static GraphicsPath Path(string text, DocObjects.Font font, float size)
    {
      var path = new GraphicsPath();
      var style = (font != null && font.Bold ? FontStyle.Bold : FontStyle.Regular) | (font != null && font.Italic ? FontStyle.Italic : FontStyle.Regular);
      FontFamily family;
      try { family = new FontFamily(font?.FamilyName ?? "Arial"); }
      catch (ArgumentException) { family = FontFamily.GenericSansSerif; }
      using (family)
        path.AddString(text, family, (int)style, size, new PointF(0, 0), StringFormat.GenericTypographic);
      return path;
    }

    /// <summary>The width of one line of text whose capitals are the given height.</summary>
    internal static double LineWidth(string line, DocObjects.Font font, double height)
    {
      if (string.IsNullOrEmpty(line) || !(height > 0)) return 0;
      const float size = 100f;
      using (var path = Path(line, font, size))
      {
        var bounds = path.GetBounds();
        double width = bounds.Width > 0 ? bounds.Right : 0;
        return width / (size * CapHeight) * height;
      }
    }

    /// <summary>
    /// The closed outlines of the glyphs of each line, as polylines in the text's own plane: capitals the given
    /// height, the first line's baseline on y = 0 and each further line lineSpacing lower.
    /// </summary>
    internal static List<Point3d[]> Outlines(string text, DocObjects.Font font, double height, double lineSpacing)
    {
      var result = new List<Point3d[]>();
      if (string.IsNullOrEmpty(text) || !(height > 0)) return result;
      const float size = 100f;
      double scale = height / (size * CapHeight);
      var lines = text.Replace("\r\n", "\n").Split('\n');
      for (int li = 0; li < lines.Length; li++)
      {
        if (lines[li].Length == 0) continue;
        using (var path = Path(lines[li], font, size))
        {
          // the baseline of the font at this size, from the top of the line box
          double baseline = size * 0.8;
          path.Flatten(new System.Drawing.Drawing2D.Matrix(), 0.25f);
          if (path.PointCount == 0) continue;
          var points = path.PathPoints;
          var types = path.PathTypes;
          var figure = new List<Point3d>();
          for (int i = 0; i < points.Length; i++)
          {
            var kind = types[i] & (byte)PathPointType.PathTypeMask;
            if (kind == (byte)PathPointType.Start && figure.Count > 0) { Close(figure, result); figure = new List<Point3d>(); }
            figure.Add(new Point3d(points[i].X * scale, (baseline - points[i].Y) * scale - li * lineSpacing, 0));
            if ((types[i] & (byte)PathPointType.CloseSubpath) != 0) { Close(figure, result); figure = new List<Point3d>(); }
          }
          Close(figure, result);
        }
      }
      return result;
    }

    static void Close(List<Point3d> figure, List<Point3d[]> result)
    {
      if (figure.Count < 3) return;
      if (figure[0] != figure[figure.Count - 1]) figure.Add(figure[0]);
      result.Add(figure.ToArray());
    }
  }
}
