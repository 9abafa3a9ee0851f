// Stand-in for the host's display pen: colour, thickness, caps, joins and dash pattern.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace Rhino.Display
{
  public class DisplayPen
  {
    float[] m_pattern = new float[0];

    public DisplayPen() { }

    public Color Color { get; set; } = Color.Black;
    public Color HaloColor { get; set; } = Color.Empty;
    public float Thickness { get; set; } = 1f;
    public float HaloThickness { get; set; }
    public DocObjects.CoordinateSystem ThicknessSpace { get; set; } = DocObjects.CoordinateSystem.Screen;
    public DocObjects.LineCapStyle CapStyle { get; set; } = DocObjects.LineCapStyle.Round;
    public DocObjects.LineJoinStyle JoinStyle { get; set; } = DocObjects.LineJoinStyle.Round;
    public bool PatternAutoscale { get; set; } = true;
    public float PatternOffset { get; set; }
    public bool PatternBySegment { get; set; }
    public float PatternScale { get; set; } = 1f;
    public bool PatternLengthInWorldUnits { get; set; }
    Geometry.Point2d[] m_taper;
    /// <summary>Width along the curve: x is the normalized position, y the width there.</summary>
    public void SetTaper(float startThickness, Geometry.Point2d taperPoint, float endThickness)
    {
      m_taper = new[] { new Geometry.Point2d(0, startThickness), taperPoint, new Geometry.Point2d(1, endThickness) };
    }
    public void SetTaper(float startThickness, float endThickness, Geometry.Point2f taperPoint) { SetTaper(startThickness, new Geometry.Point2d(taperPoint.X, taperPoint.Y), endThickness); }
    public Geometry.Point2d[] TaperPoints => m_taper == null ? new Geometry.Point2d[0] : (Geometry.Point2d[])m_taper.Clone();
    public DocObjects.CoordinateSystem PatternLengthSpace { get; set; } = DocObjects.CoordinateSystem.Screen;
    public float[] PatternAsArray() { return (float[])m_pattern.Clone(); }
    public void SetPattern(IEnumerable<float> dashesAndGaps) { m_pattern = dashesAndGaps?.ToArray() ?? new float[0]; }
    public void SetPattern(IEnumerable<double> dashesAndGaps) { m_pattern = dashesAndGaps?.Select(d => (float)d).ToArray() ?? new float[0]; }

    /// <summary>A pen with the linetype's dashes, width and caps.</summary>
    public static DisplayPen FromLinetype(DocObjects.Linetype linetype, Color color, double patternScale)
    {
      var pen = new DisplayPen { Color = color };
      if (linetype == null) return pen;
      var pattern = new List<float>();
      for (int i = 0; i < linetype.SegmentCount; i++) { linetype.GetSegment(i, out double len, out _); pattern.Add((float)(len * patternScale)); }
      if (pattern.Count > 1) pen.SetPattern(pattern);
      if (linetype.Width > 0) pen.Thickness = (float)linetype.Width;
      pen.CapStyle = linetype.LineCapStyle;
      pen.JoinStyle = linetype.LineJoinStyle;
      return pen;
    }
    public DisplayPen Duplicate() { var p = (DisplayPen)MemberwiseClone(); p.m_pattern = (float[])m_pattern.Clone(); return p; }
  }
}
