// Stand-in for the host's section style: how cut sections are filled and outlined.
using System;
using System.Drawing;

namespace Rhino.DocObjects
{
  [Serializable]
  public class SectionStyle : ModelComponent
  {
    public SectionStyle() { }
    /// <summary>A copy of another style's settings (and name).</summary>
    public SectionStyle(SectionStyle other) : this()
    {
      if (other == null) return;
      var copy = other.Duplicate();
      foreach (var p in typeof(SectionStyle).GetProperties())
        if (p.CanRead && p.CanWrite && p.DeclaringType == typeof(SectionStyle)) p.SetValue(this, p.GetValue(copy));
      Name = other.Name;
    }

    public override ModelComponentType ComponentType => ModelComponentType.SectionStyle;
    public SectionBackgroundFillMode BackgroundFillMode { get; set; } = SectionBackgroundFillMode.Viewport;
    public Color BackgroundFillColor { get; set; } = Color.Empty;
    public Color BackgroundFillPrintColor { get; set; } = Color.Empty;
    public bool BoundaryVisible { get; set; } = true;
    public Color BoundaryColor { get; set; } = Color.Empty;
    public Color BoundaryPrintColor { get; set; } = Color.Empty;
    public double BoundaryWidthScale { get; set; } = 3.0;
    public double BoundaryPlotWeightMillimeters { get; set; }
    public int BoundaryLinetypeIndex { get; set; } = -1;
    public ObjectSectionFillRule SectionFillRule { get; set; } = ObjectSectionFillRule.ClosedCurves;
    public int HatchIndex { get; set; } = -1;
    public double HatchScale { get; set; } = 1.0;
    public double HatchRotationRadians { get; set; }
    public Color HatchPatternColor { get; set; } = Color.Empty;
    public Color HatchPatternPrintColor { get; set; } = Color.Empty;
    public double HatchPatternPlotWeightMillimeters { get; set; }

    /// <summary>The boundary linetype: the document linetype at <see cref="BoundaryLinetypeIndex"/>, or null.</summary>
    public Linetype GetBoundaryLinetype() { return BoundaryLinetypeIndex < 0 ? null : Document?.Linetypes.FindIndex(BoundaryLinetypeIndex); }
    public void SetBoundaryLinetype(Linetype linetype) { BoundaryLinetypeIndex = linetype?.Index ?? -1; }
    public void RemoveBoundaryLinetype() { BoundaryLinetypeIndex = -1; }

    public SectionStyle Duplicate() { var s = (SectionStyle)MemberwiseClone(); s.CopyUserStringsFrom(this); return s; }
    internal override string CrcContent()
    {
      return string.Join("|", Name, BackgroundFillMode, BackgroundFillColor.ToArgb(), BoundaryVisible, BoundaryColor.ToArgb(), BoundaryWidthScale,
        BoundaryLinetypeIndex, SectionFillRule, HatchIndex, HatchScale, HatchRotationRadians, HatchPatternColor.ToArgb());
    }
  }
}
