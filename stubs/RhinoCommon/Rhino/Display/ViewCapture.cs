// Stand-in for the CAD host's view capture: it draws the capture's objects as vector graphics,
// one group per layer (curves as polylines, points as dots, text dots as text); its bitmaps are blank (views draw nothing).
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Xml;
using Rhino.Geometry;

namespace Rhino.Display
{
  public class ViewCapture
  {
    const string SvgNamespace = "http://www.w3.org/2000/svg";

    public int Width { get; set; }
    public int Height { get; set; }
    /// <summary>
    /// ScaleScreenItems, DrawAxes, DrawGrid, DrawGridAxes, Preview and RealtimeRenderPasses are
    /// only stored here, and no capture in this stub reads them; in RhinoCommon they change what
    /// the capture draws.
    /// </summary>
    public bool ScaleScreenItems { get; set; }
    public bool DrawAxes { get; set; }
    public bool DrawGrid { get; set; }
    public bool DrawGridAxes { get; set; }
    public bool TransparentBackground { get; set; }
    public bool Preview { get; set; }
    public int RealtimeRenderPasses { get; set; }

    /// <summary>Views draw nothing here: the picture is the size asked for, filled with the background (clear when transparent).</summary>
    public System.Drawing.Bitmap CaptureToBitmap(RhinoView sourceView)
    {
      if (sourceView == null || Width <= 0 || Height <= 0) return null;
      var bitmap = new System.Drawing.Bitmap(Width, Height, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
      using (var g = Graphics.FromImage(bitmap))
        g.Clear(TransparentBackground ? Color.Transparent : Color.White);
      return bitmap;
    }

    /// <summary>Views draw nothing here, so there is no picture.</summary>
    public static System.Drawing.Bitmap CaptureToBitmap(ViewCaptureSettings settings) { return null; }
    /// <summary>Sends the pages to the printer; this host drives no printer, so nothing is sent.</summary>
    public static bool SendToPrinter(string printerName, ViewCaptureSettings[] settings) { return false; }
    /// <summary>No printer is attached: nothing is sent.</summary>
    public static bool SendToPrinter(string printerName, ViewCaptureSettings[] settings, int copies, string printToFilePath) { return false; }
    public static XmlDocument CaptureToSvg(ViewCaptureSettings settings)
    {
      if (settings == null || settings.Document == null) return null;
      var media = settings.MediaSize;
      if (media.Width <= 0 || media.Height <= 0) return null;
      var objects = settings.ObjectsToDraw();
      var map = settings.PageMapping(objects);
      double dpmm = settings.DotsPerMillimeter;

      var xml = new XmlDocument();
      var svg = xml.CreateElement("svg", SvgNamespace);
      svg.SetAttribute("version", "1.1");
      svg.SetAttribute("width", Num(media.Width));
      svg.SetAttribute("height", Num(media.Height));
      svg.SetAttribute("viewBox", "0 0 " + Num(media.Width) + " " + Num(media.Height));
      xml.AppendChild(svg);

      var layers = settings.Document.Layers;
      foreach (var group in objects.GroupBy(o => o.Attributes.LayerIndex).OrderBy(g => g.Key))
      {
        var layer = layers.FindIndex(group.Key);
        var g = xml.CreateElement("g", SvgNamespace);
        g.SetAttribute("id", "layer" + group.Key.ToString(CultureInfo.InvariantCulture));
        g.SetAttribute("data-layer", layer?.Name ?? string.Empty);
        svg.AppendChild(g);
        foreach (var obj in group)
        {
          var attrs = obj.Attributes;
          var color = attrs.ColorSource == DocObjects.ObjectColorSource.ColorFromObject || layer == null ? attrs.ObjectColor : layer.Color;
          double width = (attrs.PlotWeight > 0 ? attrs.PlotWeight : settings.DefaultPrintWidthMillimeters) * dpmm;
          var geometry = obj.Geometry;
          // Only curves, points, point clouds and text dots are written; any other geometry is
          // skipped, whereas RhinoCommon's SVG capture also draws other kinds of objects.
          if (geometry is Curve curve)
            g.AppendChild(CurveElement(xml, curve, map, color, width));
          else if (geometry is Geometry.Point point)
            g.AppendChild(Dot(xml, map(point.Location), settings.Resolution / 72.0 * 3, color));
          else if (geometry is PointCloud cloud)
            foreach (var p in cloud.GetPoints()) g.AppendChild(Dot(xml, map(p), settings.Resolution / 72.0 * 2, color));
          else if (geometry is TextDot dot)
            g.AppendChild(Text(xml, dot, map(dot.Point), settings.Resolution / 72.0, color));
        }
      }
      return xml;
    }

    static XmlElement CurveElement(XmlDocument xml, Curve curve, Func<Point3d, PointF> map, Color color, double width)
    {
      IEnumerable<Point3d> points;
      Polyline polyline;
      if (curve.TryGetPolyline(out polyline))
        points = polyline;
      else
        points = curve.DivideByCount(64, true).Select(curve.PointAt);
      var list = points.Select(map).ToList();
      bool closed = curve.IsClosed && list.Count > 2;
      if (closed) list.RemoveAt(list.Count - 1);
      var e = xml.CreateElement(closed ? "polygon" : "polyline", SvgNamespace);
      var sb = new StringBuilder();
      foreach (var p in list)
      {
        if (sb.Length > 0) sb.Append(' ');
        sb.Append(Num(p.X)).Append(',').Append(Num(p.Y));
      }
      e.SetAttribute("points", sb.ToString());
      e.SetAttribute("fill", "none");
      e.SetAttribute("stroke", Rgb(color));
      e.SetAttribute("stroke-width", Num(width));
      return e;
    }

    static XmlElement Dot(XmlDocument xml, PointF p, double radius, Color color)
    {
      var e = xml.CreateElement("circle", SvgNamespace);
      e.SetAttribute("cx", Num(p.X));
      e.SetAttribute("cy", Num(p.Y));
      e.SetAttribute("r", Num(radius));
      e.SetAttribute("fill", Rgb(color));
      return e;
    }

    static XmlElement Text(XmlDocument xml, TextDot dot, PointF p, double dotsPerPoint, Color color)
    {
      var e = xml.CreateElement("text", SvgNamespace);
      e.SetAttribute("x", Num(p.X));
      e.SetAttribute("y", Num(p.Y));
      e.SetAttribute("font-family", dot.FontFace);
      e.SetAttribute("font-size", Num(dot.FontHeight * dotsPerPoint));
      if (dot.Bold) e.SetAttribute("font-weight", "bold");
      if (dot.Italic) e.SetAttribute("font-style", "italic");
      e.SetAttribute("text-anchor", "middle");
      e.SetAttribute("fill", Rgb(color));
      e.InnerText = dot.Text ?? string.Empty;
      return e;
    }

    static string Rgb(Color c) { return string.Format(CultureInfo.InvariantCulture, "rgb({0},{1},{2})", c.R, c.G, c.B); }
    static string Num(double v) { return v.ToString("0.###", CultureInfo.InvariantCulture); }
  }
}
