/*
 * Turns the host's view captures into vector PDF pages. AddPage renders the settings to SVG,
 * scales dots to points and replays each top-level group's polylines, polygons, circles and text
 * on a new page. When LayersAsOptionalContentGroups is on, each group is wrapped in an optional
 * content group looked up by its layer name. m_layers keeps those groups across pages, so one name
 * maps to one group in the whole file. Write saves every page added so far.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.Xml;
using Rhino;
using Rhino.Display;
using Rhino.FileIO;
using Xfinium.Pdf;
using Xfinium.Pdf.Graphics;
using Xfinium.Pdf.Graphics.OptionalContent;

namespace ExportPDF
{
  /// <summary>
  /// The PDF document the exporter fills: each added page draws what the host's view capture draws
  /// for its settings, layer by layer, and Write saves all pages in one file.
  /// </summary>
  public class PdfDocumentWriter : FilePdf
  {
    /// <summary>
    /// The single document that every AddPage call appends to and that both Write overloads save
    /// whole.
    /// </summary>
    readonly PdfFixedDocument m_document = new PdfFixedDocument();
    readonly FontCache m_fonts = new FontCache();
    // One PDF layer per document layer, shared by all pages.
    readonly Dictionary<string, NodeData> m_layers = new Dictionary<string, NodeData>();

    /// <summary>
    /// Returns the zero-based index of the new page, or -1 when the capture gave nothing and no
    /// page was added.
    /// </summary>
    public override int AddPage(ViewCaptureSettings settings)
    {
      var capture = ViewCapture.CaptureToSvg(settings);
      if (capture == null)
        return -1;

      // The capture is in dots at the settings' resolution; PDF pages are in points.
      double scale = 72.0 / settings.Resolution;
      var page = m_document.Pages.Add();
      // Example: a media size of 2550 x 3300 dots at resolution 300 gives a scale of 0.24 and a
      // 612 x 792 point page.
      page.Width = settings.MediaSize.Width * scale;
      page.Height = settings.MediaSize.Height * scale;

      // Only element children of the root named "g" are drawn. Inside a group, Draw handles just
      // polyline, polygon, circle and text, so nested groups and other elements draw nothing.
      foreach (XmlNode node in capture.DocumentElement.ChildNodes)
      {
        var group = node as XmlElement;
        if (group == null || group.LocalName != "g")
          continue;
        NodeData layer = null;
        if (LayersAsOptionalContentGroups)
        {
          layer = LayerNode(settings.Document, group.GetAttribute("data-layer"));
          // Begin and End must pair on the same page graphics. layer stays null when the option is
          // off, so the End below is then skipped too.
          page.Graphics.BeginOptionalContentGroup(layer.OCG);
        }
        foreach (XmlNode child in group.ChildNodes)
        {
          if (child is XmlElement element)
            Draw(page.Graphics, element, scale);
        }
        if (layer != null)
          page.Graphics.EndOptionalContentGroup();
      }
      return m_document.Pages.Count - 1;
    }

    public override void Write(string filename)
    {
      m_document.Save(filename);
    }

    public override void Write(Stream stream)
    {
      m_document.Save(stream);
    }

    /// <summary>
    /// Makes a layer's group on first use of its name. It creates the document's optional content
    /// properties if none exist yet and registers the group there exactly once. With no document,
    /// the Layer field is left null.
    /// </summary>
    NodeData LayerNode(RhinoDoc doc, string name)
    {
      NodeData node;
      if (!m_layers.TryGetValue(name, out node))
      {
        node = new NodeData { Layer = doc?.Layers.FindName(name), OCG = new PdfOptionalContentGroup(name) };
        if (m_document.OptionalContentProperties == null)
          m_document.OptionalContentProperties = new PdfOptionalContentProperties();
        m_document.OptionalContentProperties.OptionalContentGroups.Add(node.OCG);
        m_layers.Add(name, node);
      }
      return node;
    }

    void Draw(PdfGraphics graphics, XmlElement element, double scale)
    {
      switch (element.LocalName)
      {
        // "points" holds space-separated "x,y" pairs. The first pair starts the subpath and each
        // later pair adds a line, which is stroked and never filled. For example, "10,20 30,40" at
        // scale 0.24 draws from (2.4, 4.8) to (7.2, 9.6).
        case "polyline":
        case "polygon":
          {
            var path = new PdfPath();
            bool first = true;
            foreach (var pair in element.GetAttribute("points").Split(new[] { ' ' }, System.StringSplitOptions.RemoveEmptyEntries))
            {
              var xy = pair.Split(',');
              double x = Num(xy[0]) * scale, y = Num(xy[1]) * scale;
              if (first) path.StartSubpath(x, y); else path.AddLineTo(x, y);
              first = false;
            }
            if (element.LocalName == "polygon")
              path.CloseSubpath();
            var pen = new PdfPen(Colour(element.GetAttribute("stroke")), Num(element.GetAttribute("stroke-width")) * scale);
            graphics.DrawPath(pen, path);
            break;
          }
        case "circle":
          {
            double r = Num(element.GetAttribute("r")) * scale;
            var path = new PdfPath();
            // AddEllipse takes the bounding box's corner and size, so the centre is moved back by
            // the radius. Example: cx 100, cy 50, r 10 at scale 1 gives the box (90, 40, 20, 20),
            // filled with no stroke.
            path.AddEllipse(Num(element.GetAttribute("cx")) * scale - r, Num(element.GetAttribute("cy")) * scale - r, 2 * r, 2 * r);
            graphics.DrawPath(new PdfBrush(Colour(element.GetAttribute("fill"))), path);
            break;
          }
        case "text":
          {
            var style = FontStyle.Regular;
            if (element.GetAttribute("font-weight") == "bold") style |= FontStyle.Bold;
            if (element.GetAttribute("font-style") == "italic") style |= FontStyle.Italic;
            float height = (float)(Num(element.GetAttribute("font-size")) * scale);
            var face = new Rhino.DocObjects.Font(element.GetAttribute("font-family"));
            var font = m_fonts.GetFont(face, height, style);
            double x = Num(element.GetAttribute("x")) * scale;
            // A middle anchor moves x left by half the measured width: text 40 points wide starts
            // 20 points left of x.
            if (element.GetAttribute("text-anchor") == "middle")
              x -= TextWidth(face.LogfontName, height, style, element.InnerText) / 2;
            graphics.DrawString(element.InnerText, font, new PdfBrush(Colour(element.GetAttribute("fill"))), x, Num(element.GetAttribute("y")) * scale);
            break;
          }
      }
    }

    /// <summary>
    /// Measures with GDI+ in point units on a 1x1 bitmap. The width limit of int.MaxValue keeps the
    /// text on one line, and GenericTypographic leaves out the default padding.
    /// </summary>
    static double TextWidth(string face, float heightPoints, FontStyle style, string text)
    {
      using (var font = new Font(face, heightPoints, style, GraphicsUnit.Point))
      using (var bmp = new Bitmap(1, 1))
      using (var g = Graphics.FromImage(bmp))
      {
        g.PageUnit = GraphicsUnit.Point;
        return g.MeasureString(text, font, int.MaxValue, StringFormat.GenericTypographic).Width;
      }
    }

    static double Num(string s)
    {
      double v;
      // Parsing with the invariant culture reads "1.5" the same on any machine locale. A missing
      // or unparsable value gives 0.
      return double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out v) ? v : 0.0;
    }

    /// <summary>An "rgb(r,g,b)" colour of the capture.</summary>
    static PdfRgbColor Colour(string rgb)
    {
      // "rgb(255,128,0)" becomes the parts 255, 128 and 0. Any value that does not split into
      // three parts, such as "none" or an empty one, gives black.
      var parts = rgb.Replace("rgb(", "").Replace(")", "").Split(',');
      if (parts.Length != 3)
        return new PdfRgbColor(0, 0, 0);
      return new PdfRgbColor((byte)Num(parts[0]), (byte)Num(parts[1]), (byte)Num(parts[2]));
    }
  }
}
