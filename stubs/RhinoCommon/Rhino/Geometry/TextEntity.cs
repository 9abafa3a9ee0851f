// Stand-in for the host's text annotation.
using System;
using System.Collections.Generic;
using Rhino.DocObjects;

namespace Rhino.Geometry
{
  [Serializable]
  public class TextEntity : AnnotationBase
  {
    public TextEntity() { }

    public override AnnotationType AnnotationType => AnnotationType.Text;
    public TextJustification Justification { get; set; } = TextJustification.BottomLeft;
    public TextHorizontalAlignment TextHorizontalAlignment { get; set; } = TextHorizontalAlignment.Left;
    public TextVerticalAlignment TextVerticalAlignment { get; set; } = TextVerticalAlignment.Bottom;

    public static TextEntity Create(string text, Plane plane, DimensionStyle style, bool wrapped, double rectWidth, double rotationRadians)
    {
      var t = new TextEntity { Plane = plane, PlainText = text, TextIsWrapped = wrapped, FormatWidth = rectWidth, TextRotationRadians = rotationRadians };
      if (style != null) t.DimensionStyleId = style.Id;
      return t;
    }
    public static TextEntity CreateWithRichText(string richTextString, Plane plane, DimensionStyle style, bool wrapped, double rectWidth, double rotationRadians)
    {
      var t = Create(string.Empty, plane, style, wrapped, rectWidth, rotationRadians);
      t.RichText = richTextString;
      return t;
    }
    /// <summary>Glyph outlines need the font renderer, which is not available: no curves.</summary>
    public Curve[] Explode() { return new Curve[0]; }
    public Curve[] CreateCurves(DimensionStyle dimstyle, bool allowOpen) { return CreateCurves(dimstyle, allowOpen, false, 1.0, 0.0); }

    public static TextEntity CreateWithTextRuns(TextRun[] runs, DimensionStyle dimstyle)
    {
      var t = new TextEntity();
      if (dimstyle != null) t.DimensionStyleId = dimstyle.Id;
      if (runs != null) t.SetTextRuns(runs);
      return t;
    }
    /// <summary>Sets the text's font (the whole text has one font here).</summary>
    public void SetFontDirect(Font font, bool clearFontOverrides) { if (font != null) Font = font; }
    public bool SetFacename(bool setOn, string facename)
    {
      if (!setOn || string.IsNullOrEmpty(facename)) return false;
      var current = Font;
      Font = Font.FromQuartetProperties(facename, current?.Bold ?? false, current?.Italic ?? false)
        ?? new Font(facename, current?.Weight ?? Font.FontWeight.Normal, current?.Style ?? Font.FontStyle.Upright, false, false);
      return true;
    }
    public bool SetBold(bool setOn)
    {
      var f = Font ?? new Font("Arial");
      Font = new Font(f.FamilyName, setOn ? Font.FontWeight.Bold : Font.FontWeight.Normal, f.Style, f.Underlined, f.Strikeout);
      return true;
    }
    public bool SetItalic(bool setOn)
    {
      var f = Font ?? new Font("Arial");
      Font = new Font(f.FamilyName, f.Weight, setOn ? Font.FontStyle.Italic : Font.FontStyle.Upright, f.Underlined, f.Strikeout);
      return true;
    }

    /// <summary>
    /// The closed glyph outlines of each line, placed as the text is: scaled by the dimension scale, turned by the
    /// text rotation and put on the text's plane. Small capitals and extra spacing are not laid out.
    /// </summary>
    List<Curve[]> OutlineLines(DimensionStyle dimstyle)
    {
      var style = GetDimensionStyle(dimstyle) ?? dimstyle;
      double height = style?.TextHeight ?? TextHeight;
      double feed = height * (style?.LineSpaceScale ?? 1.0) * 1.6;
      var xform = Rhino.Geometry.Transform.PlaneToPlane(Plane.WorldXY, Plane) * Rhino.Geometry.Transform.Rotation(TextRotationRadians, Vector3d.ZAxis, Point3d.Origin) * Rhino.Geometry.Transform.Scale(Point3d.Origin, style?.DimensionScale ?? 1.0);
      var lines = new List<Curve[]>();
      var text = PlainText ?? string.Empty;
      var rows = text.Replace("\r\n", "\n").Split('\n');
      for (int i = 0; i < rows.Length; i++)
      {
        var curves = new List<Curve>();
        // each row is laid out alone, then moved down to its line
        foreach (var outline in TextOutlines.Outlines(rows[i], Font, height, feed))
        {
          var curve = new PolylineCurve(outline);
          curve.Transform(xform * Rhino.Geometry.Transform.Translation(0, -i * feed, 0));
          curves.Add(curve);
        }
        if (curves.Count > 0) lines.Add(curves.ToArray());
      }
      return lines;
    }
    /// <summary>
    /// allowOpen has no effect in this stub, which returns only the closed glyph outlines. The
    /// host's text keeps open strokes, as from single-stroke fonts, when allowOpen is true.
    /// </summary>
    public Curve[] CreateCurves(DimensionStyle dimstyle, bool allowOpen, bool smallCapsFromLowercase, double smallCapsScale, double spacing)
    {
      var all = new List<Curve>();
      foreach (var line in OutlineLines(dimstyle)) all.AddRange(line);
      return all.ToArray();
    }
    /// <summary>The outlines in groups: one group per line of text.</summary>
    public List<Curve[]> CreateCurvesGrouped(DimensionStyle dimstyle, bool allowOpen, bool smallCapsFromLowercase, double smallCapsScale, double spacing) { return OutlineLines(dimstyle); }
    public Brep[] CreateSurfaces(DimensionStyle dimstyle, bool smallCapsFromLowercase, double smallCapsScale, double spacing)
    {
      return Brep.CreatePlanarBreps(CreateCurves(dimstyle, false, smallCapsFromLowercase, smallCapsScale, spacing)) ?? new Brep[0];
    }
    public List<Brep[]> CreateSurfacesGrouped(DimensionStyle dimstyle, double smallCapsScale, double spacing)
    {
      return OutlineLines(dimstyle).ConvertAll(line => Brep.CreatePlanarBreps(line) ?? new Brep[0]);
    }
    public Extrusion[] CreateExtrusions(DimensionStyle dimstyle, double height, double smallCapsScale, double spacing) { return CreateExtrusions(dimstyle, height, false, smallCapsScale, spacing); }
    public Extrusion[] CreateExtrusions(DimensionStyle dimstyle, double height, bool smallCapsFromLowercase, double smallCapsScale, double spacing)
    {
      var all = new List<Extrusion>();
      foreach (var line in CreateExtrusionsGrouped(dimstyle, smallCapsScale, height, spacing)) all.AddRange(line);
      return all.ToArray();
    }
    public List<Extrusion[]> CreateExtrusionsGrouped(DimensionStyle dimstyle, double smallCapsScale, double height, double spacing)
    {
      return OutlineLines(dimstyle).ConvertAll(line => Array.FindAll(Array.ConvertAll(line, c => Extrusion.Create(c, height, true)), e => e != null));
    }
    public Brep[] CreatePolySurfaces(DimensionStyle dimstyle, double height, bool smallCapsFromLowercase, double smallCapsScale, double spacing)
    {
      var all = new List<Brep>();
      foreach (var line in CreatePolysurfacesGrouped(dimstyle, smallCapsScale, height, spacing)) all.AddRange(line);
      return all.ToArray();
    }
    public List<Brep[]> CreatePolysurfacesGrouped(DimensionStyle dimstyle, double smallCapsScale, double height, double spacing)
    {
      return CreateExtrusionsGrouped(dimstyle, smallCapsScale, height, spacing).ConvertAll(line => Array.FindAll(Array.ConvertAll(line, e => e.ToBrep(false)), b => b != null));
    }
  }
}
