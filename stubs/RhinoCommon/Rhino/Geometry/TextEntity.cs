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
    public Curve[] CreateCurves(DimensionStyle dimstyle, bool allowOpen) { return new Curve[0]; }
  }
}
