// Stand-in for the host's dimension base: measured value and text position.
using System;
using System.Globalization;

namespace Rhino.Geometry
{
  [Serializable]
  public abstract class Dimension : AnnotationBase
  {
    protected Dimension() { }
    /// <summary>The detail the dimension measures through, or empty when it measures the model.</summary>
    public System.Guid DetailMeasured { get; set; }

    /// <summary>The measured value (length, radius or angle in degrees).</summary>
    public abstract double NumericValue { get; }

    /// <summary>The dimension drawn as plain curves: the segments between its defining points, in order.</summary>
    public GeometryBase[] Explode()
    {
      var pts = new System.Collections.Generic.List<Point3d>(AnnotationPoints());
      var pieces = new System.Collections.Generic.List<GeometryBase>();
      for (int i = 1; i < pts.Count; i++)
        if (pts[i - 1].DistanceTo(pts[i]) > RhinoMath.ZeroTolerance) pieces.Add(new LineCurve(pts[i - 1], pts[i]));
      return pieces.ToArray();
    }
    public Point2d TextPosition { get; set; }
    public bool UseDefaultTextPoint { get; set; } = true;
    /// <summary>The text the user typed in place of the measured value.</summary>
    public string PlainUserText { get; set; } = string.Empty;
    public string Prefix { get { return DimensionStyle.Prefix; } set { Override().Prefix = value; } }
    public string Suffix { get { return DimensionStyle.Suffix; } set { Override().Suffix = value; } }
    public bool ForceArrowPosition { get; set; }
    public bool ForceTextPosition { get; set; }
    public double DistanceScale { get; set; } = 1.0;

    /// <summary>The dimension text: the value with the style's resolution, prefix and suffix.</summary>
    public string GetDistanceDisplayText(LengthUnit unitsystem, DocObjects.DimensionStyle style)
    {
      style = style ?? DimensionStyle;
      var v = NumericValue * style.LengthFactor * DistanceScale;
      return style.Prefix + v.ToString("F" + Math.Max(0, style.LengthResolution), CultureInfo.InvariantCulture) + style.Suffix;
    }
    public string GetDistanceDisplayText(UnitSystem unitsystem, DocObjects.DimensionStyle style) { return GetDistanceDisplayText(LengthUnit.FromKnownUnitSystem(unitsystem), style); }
    public bool UpdateDimensionText(DocObjects.DimensionStyle style, LengthUnit units) { PlainText = GetDistanceDisplayText(units, style); return true; }
  }
}
