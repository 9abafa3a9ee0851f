// Stand-in for the host's 3D display text: string, plane and height.
using System;

namespace Rhino.Display
{
  public class Text3d : IDisposable
  {
    public Text3d(string text) : this(text, Geometry.Plane.WorldXY, 1.0) { }
    public Text3d(string text, Geometry.Plane plane, double height) { Text = text; TextPlane = plane; Height = height; }

    public string Text { get; set; }
    public Geometry.Plane TextPlane { get; set; }
    public double Height { get; set; }
    public string FontFace { get; set; } = "Arial";
    public bool Bold { get; set; }
    public bool Italic { get; set; }
    public DocObjects.TextHorizontalAlignment HorizontalAlignment { get; set; } = DocObjects.TextHorizontalAlignment.Left;
    public DocObjects.TextVerticalAlignment VerticalAlignment { get; set; } = DocObjects.TextVerticalAlignment.Bottom;
    /// <summary>Box of the text measured with the font, from the plane origin, in the plane.</summary>
    public Geometry.BoundingBox BoundingBox
    {
      get
      {
        var p = TextPlane;
        double w = 0;
        if (!string.IsNullOrEmpty(Text))
        {
          const float size = 100f;
          using (var bmp = new System.Drawing.Bitmap(1, 1))
          using (var g = System.Drawing.Graphics.FromImage(bmp))
          using (var font = new System.Drawing.Font(FontFace, size, (Bold ? System.Drawing.FontStyle.Bold : 0) | (Italic ? System.Drawing.FontStyle.Italic : 0), System.Drawing.GraphicsUnit.Pixel))
            w = g.MeasureString(Text, font, int.MaxValue, System.Drawing.StringFormat.GenericTypographic).Width / size * Height;
        }
        return new Geometry.BoundingBox(new[] { p.Origin, p.PointAt(w, 0), p.PointAt(w, Height), p.PointAt(0, Height) });
      }
    }
    /// <summary>
    /// The stub holds nothing to free; RhinoCommon's Text3d releases a native object here.
    /// </summary>
    public void Dispose() { }
  }
}
