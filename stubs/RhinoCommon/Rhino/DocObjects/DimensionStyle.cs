// Stand-in for the host's annotation (dimension) style: every setting is a field with a default, and
// a child style records which fields it overrides from its parent.
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;

namespace Rhino.DocObjects
{
  [Serializable]
  public class DimensionStyle : ModelComponent
  {
    /// <summary>A blank image of the size: the display draws nothing here.</summary>
    public Bitmap CreatePreviewBitmap(int width, int height, bool wireframe)
    {
      // This stub returns a plain white image of the requested size (at least 1 by 1 pixel) and
      // ignores the wireframe flag. RhinoCommon instead renders a preview of a dimension drawn
      // with this style's settings.
      var bitmap = new Bitmap(Math.Max(1, width), Math.Max(1, height));
      using (var g = Graphics.FromImage(bitmap)) g.Clear(Color.White);
      return bitmap;
    }
    public enum Field
    {
      Unset = 0,
      AllFields,
      AltBelow,
      AltRound,
      AltToleranceResolution,
      AltZeroSuppress,
      Alternate,
      AlternateBelowLine,
      AlternateDimensionLengthDisplay,
      AlternateLengthFactor,
      AlternateLengthResolution,
      AlternatePrefix,
      AlternateRoundoff,
      AlternateSuffix,
      AlternateToleranceResolution,
      AlternateUnitsDisplay,
      AlternateZeroSuppress,
      AngleFormat,
      AngleResolution,
      AngleZeroSuppress,
      AngularRound,
      AngularRoundoff,
      ArcLengthSymbol,
      ArrowBlockId1,
      ArrowBlockId2,
      ArrowFit,
      ArrowLength,
      ArrowType1,
      ArrowType2,
      Arrowsize,
      BaselineSpacing,
      CenterMarkSize,
      CenterMarkType,
      Centermark,
      CentermarkStyle,
      ClippingArrowLength,
      ClippingArrowType1,
      ClippingArrowType2,
      DecimalSeparator,
      DimExtension,
      DimRadialTextAngleStyle,
      DimRadialTextAngleType,
      DimRadialTextLocation,
      DimRadialTextOrientation,
      DimTextAngleStyle,
      DimTextAngleType,
      DimTextLocation,
      DimTextOrientation,
      DimensionLengthDisplay,
      DimensionLineExtension,
      DimensionLineSpacing,
      DimensionScale,
      DrawForward,
      DrawMask,
      DrawTextMask,
      ExtExtension,
      ExtOffset,
      ExtensionLineExtension,
      ExtensionLineOffset,
      FitArrow,
      FitText,
      FixedExtensionLength,
      FixedExtensionOn,
      Font,
      ForceDimLine,
      ForceDimensionLineBetweenExtensionLines,
      LeaderArrowBlock,
      LeaderArrowBlockId,
      LeaderArrowLength,
      LeaderArrowType,
      LeaderArrowsize,
      LeaderContentAngle,
      LeaderContentAngleStyle,
      LeaderContentAngleType,
      LeaderCurveType,
      LeaderHasLanding,
      LeaderLandingLength,
      LeaderTextHorizontalAlignment,
      LeaderTextOrientation,
      LeaderTextVerticalAlignment,
      LengthFactor,
      LengthResolution,
      LineSpaceScale,
      MaskBorder,
      MaskColor,
      MaskColorSource,
      MaskFrameType,
      MaskOffset,
      Name,
      Prefix,
      Round,
      Roundoff,
      StackFormat,
      StackFractionFormat,
      StackHeightScale,
      StackTextheightScale,
      Suffix,
      SuppressArrow1,
      SuppressArrow2,
      SuppressExtension1,
      SuppressExtension2,
      TextFit,
      TextGap,
      TextHeight,
      TextHorizontalAlignment,
      TextMoveLeader,
      TextOrientation,
      TextRotation,
      TextUnderlined,
      TextVerticalAlignment,
      ToleranceFormat,
      ToleranceHeightScale,
      ToleranceLowerValue,
      ToleranceResolution,
      ToleranceUpperValue,
      UseKerning,
      ZeroSuppress
    }
    public enum ArrowType { None = 0, UserBlock = 1, SolidTriangle = 2, Dot = 3, Tick = 4, ShortTriangle = 5, OpenArrow = 6, Rectangle = 7, LongTriangle = 8, LongerTriangle = 9, DatumTriangle = 10 }
    public enum ClippingArrowType { None = 0, NoneReverse = 1, Line = 2, Arrow = 3, OpenArrow = 4, Triangle = 5, OffsetArrow = 6, OffsetTriangle = 7, Rectangle = 8, Ribbon = 9, Inside = 10, QuarterInside = 11, SmallYInside = 12, LongYInside = 13, LongYOutside = 14, FullYInside = 15 }
    public enum LeaderContentAngleStyle { Horizontal = 0, Aligned = 1, Rotated = 2 }
    public enum TextLocation { AboveDimLine = 0, InDimLine = 1, BelowDimLine = 2, HorizontalToScreen = 3, InLine = 4 }
    public enum LeaderCurveStyle { None = 0, Polyline = 1, Spline = 2, Straight = Polyline, Arc = Spline }
    public enum ZeroSuppression { None = 0, SuppressLeading = 1, SuppressTrailing = 2, SuppressLeadingAndTrailing = 3, SuppressZeroFeet = 4, SuppressZeroInches = 8, SuppressZeroFeetAndZeroInches = 12,
      SuppressLeadingZeros = SuppressLeading, SuppressTrailingZeros = SuppressTrailing, SuppressLeadingAndTrailingZeros = SuppressLeadingAndTrailing }
    public enum ToleranceDisplayFormat { None = 0, Symmetrical = 1, Deviation = 2, Limits = 3 }
    public enum CenterMarkStyle { None = 0, Mark = 1, MarkAndLines = 2 }
    public enum ArrowFit { Auto = 0, ArrowsInside = 1, ArrowsOutside = 2, ForceWithin = ArrowsInside, ForceOutside = ArrowsOutside }
    public enum TextFit { Auto = 0, TextInside = 1, TextRight = 2, TextLeft = 3, TextHintRight = 4, TextHintLeft = 5 }
    public enum StackDisplayFormat { None = 0, StackHorizontal = 1, StackDiagonal = 2 }
    public enum MaskType { BackgroundColor = 0, MaskColor = 1 }
    public enum MaskFrame { NoFrame = 0, RectFrame = 1, CapsuleFrame = 2, Invisible = NoFrame, Rectangular = RectFrame, Capsule = CapsuleFrame, Circle = 3, Square = 4, Diamond = 5, Triangle = 6, Hexagon = 7, HexagonCapsule = 8, RoundedRectangle = 9 }
    public enum LengthDisplay { ModelUnits = 0, InchesFractional = 1, FeetAndInches = 2, Millmeters = 3, Centimeters = 4, Meters = 5, Kilometers = 6, InchesDecimal = 7, FeetDecimal = 8, Miles = 9 }
    public enum AngleDisplayFormat { DecimalDegrees = 0, DegMinSec = 1, Radians = 2, Grads = 3 }

    Dictionary<Field, object> m_values = new Dictionary<Field, object>();
    HashSet<Field> m_overrides = new HashSet<Field>();

    public DimensionStyle() { }

    public override ModelComponentType ComponentType => ModelComponentType.DimStyle;

    T Get<T>(T defaultValue, Field field) { return m_values.TryGetValue(field, out var v) ? (T)v : defaultValue; }
    void Set(Field field, object value) { m_values[field] = value; if (ParentId != Guid.Empty) m_overrides.Add(field); }

    public Guid ParentId { get; set; }
    public bool IsChild => ParentId != Guid.Empty;
    public bool IsChildOf(Guid id) { return id != Guid.Empty && ParentId == id; }
    public bool IsFieldOverriden(Field field) { return m_overrides.Contains(field); }
    public void SetFieldOverride(Field field) { m_overrides.Add(field); }
    public void ClearFieldOverride(Field field) { m_overrides.Remove(field); }
    public void ClearAllFieldOverrides() { m_overrides.Clear(); }
    public bool HasFieldOverrides => m_overrides.Count > 0;
    /// <summary>Marks as overridden every field whose value differs from the other style's.</summary>
    internal void MarkDifferencesFrom(DimensionStyle other)
    {
      if (other == null) return;
      foreach (var kv in m_values)
      {
        other.m_values.TryGetValue(kv.Key, out var v);
        if (!Equals(kv.Value, v)) m_overrides.Add(kv.Key);
      }
    }
    internal void CopyField(DimensionStyle source, Field field)
    {
      if (source.m_values.TryGetValue(field, out var v)) m_values[field] = v; else m_values.Remove(field);
    }

    public Font Font { get { return Get(new Font("Arial"), Field.Font); } set { Set(Field.Font, value); } }
    public Guid ArrowBlockId1 { get { return Get(Guid.Empty, Field.ArrowBlockId1); } set { Set(Field.ArrowBlockId1, value); } }
    public Guid ArrowBlockId2 { get { return Get(Guid.Empty, Field.ArrowBlockId2); } set { Set(Field.ArrowBlockId2, value); } }
    public Guid LeaderArrowBlockId { get { return Get(Guid.Empty, Field.LeaderArrowBlockId); } set { Set(Field.LeaderArrowBlockId, value); } }
    public double ExtensionLineExtension { get { return Get(1.0, Field.ExtensionLineExtension); } set { Set(Field.ExtensionLineExtension, value); } }
    public double ExtensionLineOffset { get { return Get(0.5, Field.ExtensionLineOffset); } set { Set(Field.ExtensionLineOffset, value); } }
    public double ArrowLength { get { return Get(1.0, Field.ArrowLength); } set { Set(Field.ArrowLength, value); } }
    public double LeaderArrowLength { get { return Get(1.0, Field.LeaderArrowLength); } set { Set(Field.LeaderArrowLength, value); } }
    public double CentermarkSize { get { return Get(1.0, Field.CenterMarkSize); } set { Set(Field.CenterMarkSize, value); } }
    public double TextGap { get { return Get(0.25, Field.TextGap); } set { Set(Field.TextGap, value); } }
    public double TextHeight { get { return Get(1.0, Field.TextHeight); } set { Set(Field.TextHeight, value); } }
    public double LengthFactor { get { return Get(1.0, Field.LengthFactor); } set { Set(Field.LengthFactor, value); } }
    public double AlternateLengthFactor { get { return Get(25.4, Field.AlternateLengthFactor); } set { Set(Field.AlternateLengthFactor, value); } }
    public double ToleranceUpperValue { get { return Get(0.0, Field.ToleranceUpperValue); } set { Set(Field.ToleranceUpperValue, value); } }
    public double ToleranceLowerValue { get { return Get(0.0, Field.ToleranceLowerValue); } set { Set(Field.ToleranceLowerValue, value); } }
    public double ToleranceHeightScale { get { return Get(1.0, Field.ToleranceHeightScale); } set { Set(Field.ToleranceHeightScale, value); } }
    public double BaselineSpacing { get { return Get(3.0, Field.DimensionLineSpacing); } set { Set(Field.DimensionLineSpacing, value); } }
    public bool DrawTextMask { get { return Get(false, Field.DrawTextMask); } set { Set(Field.DrawTextMask, value); } }
    public MaskType MaskColorSource { get { return Get(MaskType.BackgroundColor, Field.MaskColorSource); } set { Set(Field.MaskColorSource, value); } }
    public Color MaskColor { get { return Get(Color.White, Field.MaskColor); } set { Set(Field.MaskColor, value); } }
    public MaskFrame MaskFrameType { get { return Get(MaskFrame.NoFrame, Field.MaskFrameType); } set { Set(Field.MaskFrameType, value); } }
    public double MaskOffset { get { return Get(0.0, Field.MaskOffset); } set { Set(Field.MaskOffset, value); } }
    public double DimensionScale { get { return Get(1.0, Field.DimensionScale); } set { Set(Field.DimensionScale, value); } }
    public double FixedExtensionLength { get { return Get(1.0, Field.FixedExtensionLength); } set { Set(Field.FixedExtensionLength, value); } }
    public bool FixedExtensionOn { get { return Get(false, Field.FixedExtensionOn); } set { Set(Field.FixedExtensionOn, value); } }
    public double TextRotation { get { return Get(0.0, Field.TextRotation); } set { Set(Field.TextRotation, value); } }
    public int LengthResolution { get { return Get(2, Field.LengthResolution); } set { Set(Field.LengthResolution, value); } }
    public int AngleResolution { get { return Get(2, Field.AngleResolution); } set { Set(Field.AngleResolution, value); } }
    public int AlternateLengthResolution { get { return Get(2, Field.AlternateLengthResolution); } set { Set(Field.AlternateLengthResolution, value); } }
    public int ToleranceResolution { get { return Get(2, Field.ToleranceResolution); } set { Set(Field.ToleranceResolution, value); } }
    public int AlternateToleranceResolution { get { return Get(2, Field.AlternateToleranceResolution); } set { Set(Field.AlternateToleranceResolution, value); } }
    public ArrowType ArrowType1 { get { return Get(ArrowType.SolidTriangle, Field.ArrowType1); } set { Set(Field.ArrowType1, value); } }
    public ArrowType ArrowType2 { get { return Get(ArrowType.SolidTriangle, Field.ArrowType2); } set { Set(Field.ArrowType2, value); } }
    public ArrowType LeaderArrowType { get { return Get(ArrowType.SolidTriangle, Field.LeaderArrowType); } set { Set(Field.LeaderArrowType, value); } }
    public ClippingArrowType ClippingArrowType1 { get { return Get(ClippingArrowType.Triangle, Field.ClippingArrowType1); } set { Set(Field.ClippingArrowType1, value); } }
    public ClippingArrowType ClippingArrowType2 { get { return Get(ClippingArrowType.Triangle, Field.ClippingArrowType2); } set { Set(Field.ClippingArrowType2, value); } }
    public double ClippingArrowLength { get { return Get(1.0, Field.ClippingArrowLength); } set { Set(Field.ClippingArrowLength, value); } }
    public AngleDisplayFormat AngleFormat { get { return Get(AngleDisplayFormat.DecimalDegrees, Field.AngleFormat); } set { Set(Field.AngleFormat, value); } }
    public LengthDisplay DimensionLengthDisplay { get { return Get(LengthDisplay.ModelUnits, Field.DimensionLengthDisplay); } set { Set(Field.DimensionLengthDisplay, value); } }
    public LengthDisplay AlternateDimensionLengthDisplay { get { return Get(LengthDisplay.ModelUnits, Field.AlternateDimensionLengthDisplay); } set { Set(Field.AlternateDimensionLengthDisplay, value); } }
    public ToleranceDisplayFormat ToleranceFormat { get { return Get(ToleranceDisplayFormat.None, Field.ToleranceFormat); } set { Set(Field.ToleranceFormat, value); } }
    public bool AlternateUnitsDisplay { get { return Get(false, Field.Alternate); } set { Set(Field.Alternate, value); } }
    public bool AlternateBelowLine { get { return Get(false, Field.AlternateBelowLine); } set { Set(Field.AlternateBelowLine, value); } }
    public bool SuppressExtension1 { get { return Get(false, Field.SuppressExtension1); } set { Set(Field.SuppressExtension1, value); } }
    public bool SuppressExtension2 { get { return Get(false, Field.SuppressExtension2); } set { Set(Field.SuppressExtension2, value); } }
    public bool SuppressArrow1 { get { return Get(false, Field.SuppressArrow1); } set { Set(Field.SuppressArrow1, value); } }
    public bool SuppressArrow2 { get { return Get(false, Field.SuppressArrow2); } set { Set(Field.SuppressArrow2, value); } }
    public double DimensionLineExtension { get { return Get(0.0, Field.DimensionLineExtension); } set { Set(Field.DimensionLineExtension, value); } }
    public string Prefix { get { return Get("", Field.Prefix); } set { Set(Field.Prefix, value); } }
    public string Suffix { get { return Get("", Field.Suffix); } set { Set(Field.Suffix, value); } }
    public string AlternatePrefix { get { return Get("", Field.AlternatePrefix); } set { Set(Field.AlternatePrefix, value); } }
    public string AlternateSuffix { get { return Get("", Field.AlternateSuffix); } set { Set(Field.AlternateSuffix, value); } }
    public bool ForceDimensionLineBetweenExtensionLines { get { return Get(false, Field.ForceDimLine); } set { Set(Field.ForceDimLine, value); } }
    public int TextMoveLeader { get { return Get(0, Field.TextMoveLeader); } set { Set(Field.TextMoveLeader, value); } }
    public int ArcLengthSymbol { get { return Get(0, Field.ArcLengthSymbol); } set { Set(Field.ArcLengthSymbol, value); } }
    public double StackHeightScale { get { return Get(0.7, Field.StackHeightScale); } set { Set(Field.StackHeightScale, value); } }
    public StackDisplayFormat StackFractionFormat { get { return Get(StackDisplayFormat.StackHorizontal, Field.StackFormat); } set { Set(Field.StackFormat, value); } }
    public double Roundoff { get { return Get(0.0, Field.Round); } set { Set(Field.Round, value); } }
    public double AlternateRoundoff { get { return Get(0.0, Field.AltRound); } set { Set(Field.AltRound, value); } }
    public double AngularRoundoff { get { return Get(0.0, Field.AngularRound); } set { Set(Field.AngularRound, value); } }
    public ZeroSuppression ZeroSuppress { get { return Get(ZeroSuppression.None, Field.ZeroSuppress); } set { Set(Field.ZeroSuppress, value); } }
    public ZeroSuppression AlternateZeroSuppress { get { return Get(ZeroSuppression.None, Field.AltZeroSuppress); } set { Set(Field.AltZeroSuppress, value); } }
    public ZeroSuppression AngleZeroSuppress { get { return Get(ZeroSuppression.None, Field.AngleZeroSuppress); } set { Set(Field.AngleZeroSuppress, value); } }
    public bool TextUnderlined { get { return Get(false, Field.TextUnderlined); } set { Set(Field.TextUnderlined, value); } }
    public TextLocation DimTextLocation { get { return Get(TextLocation.AboveDimLine, Field.DimTextLocation); } set { Set(Field.DimTextLocation, value); } }
    public TextLocation DimRadialTextLocation { get { return Get(TextLocation.InDimLine, Field.DimRadialTextLocation); } set { Set(Field.DimRadialTextLocation, value); } }
    public LeaderContentAngleStyle DimTextAngleType { get { return Get(LeaderContentAngleStyle.Aligned, Field.DimTextAngleStyle); } set { Set(Field.DimTextAngleStyle, value); } }
    public LeaderContentAngleStyle DimRadialTextAngleType { get { return Get(LeaderContentAngleStyle.Horizontal, Field.DimRadialTextAngleStyle); } set { Set(Field.DimRadialTextAngleStyle, value); } }
    public LeaderContentAngleStyle LeaderContentAngleType { get { return Get(LeaderContentAngleStyle.Horizontal, Field.LeaderContentAngleStyle); } set { Set(Field.LeaderContentAngleStyle, value); } }
    public double LeaderContentAngleRadians { get { return Get(0.0, Field.LeaderContentAngle); } set { Set(Field.LeaderContentAngle, value); } }
    public LeaderCurveStyle LeaderCurveType { get { return Get(LeaderCurveStyle.Polyline, Field.LeaderCurveType); } set { Set(Field.LeaderCurveType, value); } }
    public bool LeaderHasLanding { get { return Get(false, Field.LeaderHasLanding); } set { Set(Field.LeaderHasLanding, value); } }
    public double LeaderLandingLength { get { return Get(1.0, Field.LeaderLandingLength); } set { Set(Field.LeaderLandingLength, value); } }
    public TextHorizontalAlignment LeaderTextHorizontalAlignment { get { return Get(TextHorizontalAlignment.Left, Field.LeaderTextHorizontalAlignment); } set { Set(Field.LeaderTextHorizontalAlignment, value); } }
    public TextVerticalAlignment LeaderTextVerticalAlignment { get { return Get(TextVerticalAlignment.Middle, Field.LeaderTextVerticalAlignment); } set { Set(Field.LeaderTextVerticalAlignment, value); } }
    public TextOrientation LeaderTextOrientation { get { return Get(TextOrientation.InPlane, Field.LeaderTextOrientation); } set { Set(Field.LeaderTextOrientation, value); } }
    public TextHorizontalAlignment TextHorizontalAlignment { get { return Get(TextHorizontalAlignment.Left, Field.TextHorizontalAlignment); } set { Set(Field.TextHorizontalAlignment, value); } }
    public TextVerticalAlignment TextVerticalAlignment { get { return Get(TextVerticalAlignment.Top, Field.TextVerticalAlignment); } set { Set(Field.TextVerticalAlignment, value); } }
    public TextOrientation TextOrientation { get { return Get(TextOrientation.InPlane, Field.TextOrientation); } set { Set(Field.TextOrientation, value); } }
    public TextOrientation DimTextOrientation { get { return Get(TextOrientation.InPlane, Field.DimTextOrientation); } set { Set(Field.DimTextOrientation, value); } }
    public TextOrientation DimRadialTextOrientation { get { return Get(TextOrientation.InPlane, Field.DimRadialTextOrientation); } set { Set(Field.DimRadialTextOrientation, value); } }
    public bool DrawForward { get { return Get(true, Field.DrawForward); } set { Set(Field.DrawForward, value); } }
    public CenterMarkStyle CenterMarkType { get { return Get(CenterMarkStyle.Mark, Field.CenterMarkType); } set { Set(Field.CenterMarkType, value); } }
    public TextFit FitText { get { return Get(TextFit.Auto, Field.FitText); } set { Set(Field.FitText, value); } }
    public ArrowFit FitArrow { get { return Get(ArrowFit.Auto, Field.FitArrow); } set { Set(Field.FitArrow, value); } }
    public char DecimalSeparator { get { return Get('.', Field.DecimalSeparator); } set { Set(Field.DecimalSeparator, value); } }
    public double LineSpaceScale { get { return Get(1.0, Field.LineSpaceScale); } set { Set(Field.LineSpaceScale, value); } }
    public bool UseKerning { get { return Get(false, Field.UseKerning); } set { Set(Field.UseKerning, value); } }

    public double AlternateDimensionScale { get; set; } = 1.0;
    public static DimensionStyle Unset => new DimensionStyle();
    public double LeaderContentAngle { get { return RhinoMath.ToDegrees(LeaderContentAngleRadians); } set { LeaderContentAngleRadians = RhinoMath.ToRadians(value); } }

    /// <summary>Multiplies the length settings by the scale.</summary>
    public void ScaleLengthValues(double scale)
    {
      ExtensionLineExtension *= scale; ExtensionLineOffset *= scale; ArrowLength *= scale; LeaderArrowLength *= scale;
      CentermarkSize *= scale; TextGap *= scale; TextHeight *= scale; BaselineSpacing *= scale; FixedExtensionLength *= scale;
      DimensionLineExtension *= scale; LeaderLandingLength *= scale; MaskOffset *= scale;
    }

    public DimensionStyle Duplicate()
    {
      var d = (DimensionStyle)MemberwiseClone();
      d.m_values = new Dictionary<Field, object>(m_values);
      d.m_overrides = new HashSet<Field>(m_overrides);
      return d;
    }
    public DimensionStyle Duplicate(string newName, Guid newId, Guid newParentId)
    {
      var d = Duplicate();
      d.Name = newName; d.Id = newId; d.ParentId = newParentId;
      return d;
    }
    public void CopyFrom(DimensionStyle source)
    {
      m_values = new Dictionary<Field, object>(source.m_values);
      m_overrides = new HashSet<Field>(source.m_overrides);
      ParentId = source.ParentId;
    }

    internal override string CrcContent()
    {
      return string.Join("|", m_values.OrderBy(kv => kv.Key).Select(kv => kv.Key + "=" + (kv.Value is Font f ? f.FamilyName : Convert.ToString(kv.Value, System.Globalization.CultureInfo.InvariantCulture))));
    }
  }
}
