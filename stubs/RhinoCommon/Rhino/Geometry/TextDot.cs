// Stand-in for the host's text dot geometry.
using System;
using System.Collections.Generic;

namespace Rhino.Geometry
{
  [Serializable]
  public class TextDot : GeometryBase
  {
    public TextDot(string text, Point3d location) { Text = text; Point = location; FontHeight = 14; FontFace = "Arial"; }
    public Point3d Point { get; set; }
    public string Text { get; set; }
    public string SecondaryText { get; set; }
    public int FontHeight { get; set; }
    public string FontFace { get; set; }
    public DocObjects.Font Font { get { return new DocObjects.Font(FontFace); } set { if (value != null) FontFace = value.FamilyName; } }
    public bool AlwaysOnTop { get; set; }
    public bool Transparent { get; set; }
    public bool Bold { get; set; }
    public bool Italic { get; set; }
    public override DocObjects.ObjectType ObjectType => DocObjects.ObjectType.TextDot;
    internal override IEnumerable<Point3d> DefiningPoints() { yield return Point; }
    internal override void ApplyTransform(Transform xform) { Point = xform * Point; }
    internal override GeometryBase DuplicateShallowCopy()
    {
      return new TextDot(Text, Point) { SecondaryText = SecondaryText, FontHeight = FontHeight, FontFace = FontFace, AlwaysOnTop = AlwaysOnTop, Transparent = Transparent, Bold = Bold, Italic = Italic };
    }
  }
}
