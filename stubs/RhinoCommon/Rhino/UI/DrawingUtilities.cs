// Stand-in for the host's icon and image loading: resources the assembly does not hold give a
// blank placeholder of the size asked for.
using System.Drawing;
using System.Reflection;

namespace Rhino.UI
{
  public static class DrawingUtilities
  {
    /// <summary>The curve fitted into width x height pixels (y downwards) and cut into the linetype's dashes; each dash
    /// is a closed outline one pixel wide (its last point repeats the first).</summary>
    public static Rhino.Geometry.Point2f[][] CreateCurvePreviewGeometry(Rhino.Geometry.Curve curve, Rhino.DocObjects.Linetype linetype, int width, int height)
    {
      var result = new System.Collections.Generic.List<Rhino.Geometry.Point2f[]>();
      if (curve == null || width <= 0 || height <= 0) return result.ToArray();
      var box = curve.GetBoundingBox(true);
      double sx = box.Max.X - box.Min.X, sy = box.Max.Y - box.Min.Y;
      double scale = System.Math.Min(sx > 0 ? width / sx : double.MaxValue, sy > 0 ? height / sy : double.MaxValue);
      if (scale == double.MaxValue) scale = 1;
      System.Func<Rhino.Geometry.Point3d, Rhino.Geometry.Point2d> map = p => new Rhino.Geometry.Point2d((p.X - box.Min.X) * scale, height - (p.Y - box.Min.Y) * scale);
      const int samples = 128;
      var pts = new Rhino.Geometry.Point2d[samples + 1];
      for (int i = 0; i <= samples; i++) pts[i] = map(curve.PointAt(curve.Domain.ParameterAt((double)i / samples)));
      // Dash lengths in pixels; an empty pattern is one continuous dash.
      var pattern = new System.Collections.Generic.List<double>();
      for (int i = 0; i < (linetype?.SegmentCount ?? 0); i++) { linetype.GetSegment(i, out double len, out bool solid); pattern.Add((solid ? 1 : -1) * System.Math.Max(System.Math.Abs(len) * scale, 1)); }
      if (pattern.Count == 0) pattern.Add(double.MaxValue);
      int seg = 0; double left = System.Math.Abs(pattern[0]);
      for (int i = 0; i < samples; i++)
      {
        var a = pts[i]; var b = pts[i + 1];
        double length = a.DistanceTo(b), done = 0;
        while (length - done > 1e-9)
        {
          double step = System.Math.Min(left, length - done);
          if (pattern[seg] > 0)
          {
            double ux = (b.X - a.X) / length, uy = (b.Y - a.Y) / length;
            double x0 = a.X + ux * done, y0 = a.Y + uy * done, x1 = a.X + ux * (done + step), y1 = a.Y + uy * (done + step);
            double nx = -uy * 0.5, ny = ux * 0.5;
            result.Add(new[] { new Rhino.Geometry.Point2f(x0 + nx, y0 + ny), new Rhino.Geometry.Point2f(x1 + nx, y1 + ny), new Rhino.Geometry.Point2f(x1 - nx, y1 - ny), new Rhino.Geometry.Point2f(x0 - nx, y0 - ny), new Rhino.Geometry.Point2f(x0 + nx, y0 + ny) });
          }
          done += step; left -= step;
          if (left <= 1e-9) { seg = (seg + 1) % pattern.Count; left = System.Math.Abs(pattern[seg]); }
        }
      }
      return result.ToArray();
    }
    public static Icon IconFromResource(string resourceName, Assembly assembly) { return IconFromResource(resourceName, new Size(32, 32), assembly); }
    public static Icon IconFromResource(string resourceName, Size size, Assembly assembly)
    {
      var stream = assembly?.GetManifestResourceStream(resourceName);
      if (stream != null) { try { return new Icon(stream, size); } catch (System.ArgumentException) { } }
      using (var bitmap = new Bitmap(System.Math.Max(1, size.Width), System.Math.Max(1, size.Height)))
        return Icon.FromHandle(bitmap.GetHicon());
    }
    public static Image ImageFromResource(string resourceName, Assembly assembly)
    {
      var stream = assembly?.GetManifestResourceStream(resourceName);
      if (stream != null) { try { return Image.FromStream(stream); } catch (System.ArgumentException) { } }
      return new Bitmap(16, 16);
    }
    /// <summary>The host's SVG renderer is not to be had: the icon is a blank bitmap of the size asked for.</summary>
    public static Bitmap BitmapFromSvg(string svg, int width, int height) { return new Bitmap(System.Math.Max(1, width), System.Math.Max(1, height)); }
  }
}
