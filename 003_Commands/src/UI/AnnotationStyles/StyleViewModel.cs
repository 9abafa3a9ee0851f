/*
 * Holds one annotation style for the style panels to edit, as a private duplicate of a
 * DimensionStyle, so nothing reaches the document until UpdateStyleTable adds or modifies the
 * table entry. Most bound settings read and write that copy through Set, which raises the change
 * notice and sets Modified, and is skipped while DataContextIsChaning is true.
 * OnDimensionStyleTableEvent replaces the copy when the table changes the same style, but only
 * while no edits are pending, so table changes and local edits never mix. Derived flags and option
 * lists (zero suppression, resolutions, enabled states) are recomputed from the copy on each read,
 * and the setters they depend on raise their names.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using Rhino;
using Rhino.DocObjects;
using Rhino.DocObjects.Tables;
using Rhino.UI;
using static Rhino.DocObjects.DimensionStyle;

namespace Commands.UI.AnnotationStyles
{
  /// <summary>
  /// One annotation style as the style panels edit it: every setting reads and writes a working
  /// copy of the document's dimension style, and UpdateStyleTable puts the copy into the
  /// document's style table.
  /// </summary>
  class StyleViewModel : ViewModel
  {
    /// <summary>An entry of the zero suppression lists: the option's key and its description.</summary>
    public class ZeroSuppressionOption
    {
      /// <summary>
      /// Pairs a ZeroSuppression value with its localized text for the zero suppression lists.
      /// </summary>
      public ZeroSuppressionOption(ZeroSuppression value, string description)
      {
        Value = value;
        Description = description;
      }
      public ZeroSuppression Value { get; }
      /// <summary>
      /// The enum name serves as the key, and it matches the strings that LengthSuppressionOption
      /// reads and writes with ToString and Enum.TryParse.
      /// </summary>
      public string Id => Value.ToString();
      public string Description { get; }
    }

    /// <summary>
    /// The working copy. It is a duplicate made in the constructor or in
    /// OnDimensionStyleTableEvent, never the table's own object, so edits here stay invisible to
    /// the document until UpdateStyleTable.
    /// </summary>
    DimensionStyle m_style;
    /// <summary>
    /// Backing value of IsCurrentStyle, kept apart from the style because "current" is a property
    /// of the table, not of the style.
    /// </summary>
    bool m_is_current;

    /// <param name="style">A style of the document's table, or a new style not in it yet (IsNewStyle).</param>
    public StyleViewModel(RhinoDoc doc, DimensionStyle style)
    {
      // Id is taken from the passed style; for a new style it is replaced by the table's id once
      // UpdateStyleTable adds it.
      Document = doc;
      Id = style.Id;
      m_style = style.Duplicate();
      // With no document the null-conditional yields null, so the style counts as new, and
      // UpdateStyleTable and DeleteStyleFromDocument later return false.
      IsNewStyle = doc?.DimStyles.FindId(style.Id) == null;
      // IsNewStyle is tested first, so doc is only dereferenced when FindId found the style, which
      // means doc is not null there.
      m_is_current = !IsNewStyle && doc.DimStyles.CurrentId == style.Id;
    }

    public RhinoDoc Document { get; }

    /// <summary>The id of the document style this one edits; a new style takes the id the table gives it.</summary>
    public Guid Id { get; private set; }

    /// <summary>True until UpdateStyleTable has put the style into the document's table.</summary>
    public bool IsNewStyle { get; private set; }

    /// <summary>True once a setting was changed and not yet written to the table.</summary>
    public bool Modified { get; private set; }

    /// <summary>Set while a panel swaps this view model for another as its data context.</summary>
    public bool DataContextIsChaning { get; set; }

    /// <summary>The working copy, for reading.</summary>
    public DimensionStyle DimensionStyleGet => m_style;

    /// <summary>The working copy, for changing; the settings shown are read again afterwards.</summary>
    public DimensionStyle DimensionStyleSet
    {
      get
      {
        // Handing out the copy for changing counts as a modification, because the view model
        // cannot see what the caller does with it.
        Modified = true;
        // Raised with an empty name so every bound setting is refreshed, since any of them may
        // change through the returned object.
        RaisePropertyChanged(string.Empty);
        return m_style;
      }
    }

    public string Name
    {
      get => m_style.Name;
      set
      {
        // NameChanged fires only when Set accepted the new name: not for an equal name, and not
        // while DataContextIsChaning is set.
        if (Set(m_style.Name, value, v => m_style.Name = v))
          NameChanged?.Invoke(this, EventArgs.Empty);
      }
    }

    public event EventHandler NameChanged;

    /// <summary>Whether the list shows this style as the current one (the styles view model makes it the document's current).</summary>
    public bool IsCurrentStyle
    {
      get => m_is_current;
      set
      {
        // Repeated assignments of the same value raise no notice or event, so listeners that set
        // the current style in return do not loop.
        if (m_is_current == value)
          return;
        // This flag is kept outside the style and outside Set, so it does not set Modified and is
        // not blocked by DataContextIsChaning.
        m_is_current = value;
        RaisePropertyChanged();
        IsCurrentStyleChanged?.Invoke(this, EventArgs.Empty);
      }
    }

    public event EventHandler IsCurrentStyleChanged;

    /// <summary>Copies the settings of another style; name and id stay.</summary>
    public void CopyFrom(DimensionStyle source)
    {
      if (source == null)
        return;
      // The source's name and id would overwrite this style's, so both are saved here and restored
      // after the copy, keeping this style's identity.
      var name = m_style.Name;
      var id = m_style.Id;
      m_style.CopyFrom(source);
      m_style.Name = name;
      m_style.Id = id;
      // Always counts as a change, even when the source equals this style, and the empty-name
      // notice refreshes every bound setting.
      Modified = true;
      RaisePropertyChanged(string.Empty);
    }

    /// <summary>
    /// Writes the working copy into the document's style table: a new style is added, a changed one
    /// modified. True when the table changed.
    /// </summary>
    public bool UpdateStyleTable()
    {
      var table = Document?.DimStyles;
      if (table == null)
        return false;
      if (IsNewStyle)
      {
        // A new style is added whether or not it was modified. A negative index means the table
        // refused it, and the style then stays new.
        var index = table.Add(m_style, false);
        if (index < 0)
          return false;
        // The id is read back from the table entry, so Id and the copy's id both follow what the
        // table stored, not the id the style was created with.
        Id = table.FindIndex(index).Id;
        m_style.Id = Id;
        // Both flags are cleared, so a second call with no edits in between returns false instead
        // of adding the style again.
        IsNewStyle = Modified = false;
        return true;
      }
      // An existing style with no pending edits is not written, so an Apply pass over a list only
      // touches changed styles.
      if (!Modified)
        return false;
      var style = table.FindId(Id);
      // When the style is no longer in the table, or Modify fails, the method returns false and
      // Modified stays true, so the edits stay pending.
      if (style == null || !table.Modify(m_style, style.Index, false))
        return false;
      Modified = false;
      return true;
    }

    /// <summary>Deletes the style from the document's table; false when it is not there or the table keeps it (the current style).</summary>
    public bool DeleteStyleFromDocument()
    {
      // A style that was never added has nothing to delete, so Document is not consulted and the
      // result is false.
      var style = IsNewStyle ? null : Document?.DimStyles.FindId(Id);
      return style != null && Document.DimStyles.Delete(style.Index, true);
    }

    /// <summary>A change of this style in the table shows in the panels, unless edits here are pending.</summary>
    public void OnDimensionStyleTableEvent(object sender, DimStyleTableEventArgs args)
    {
      // Events without a new state, events for other styles, and events while local edits are
      // pending are ignored, so table changes never overwrite unsaved edits.
      if (args?.NewState == null || args.NewState.Id != Id || Modified)
        return;
      // The new state is duplicated so the copy stays private to this view model, as the
      // constructor's copy does.
      m_style = args.NewState.Duplicate();
      RaisePropertyChanged(string.Empty);
    }

    #region descriptions
    /// <summary>
    /// These description tables are static, so their localized strings are built once for the type
    /// and shared by every style's view model.
    /// </summary>
    public static Dictionary<LeaderContentAngleStyle, string> LeaderContentAlignmentDescriptions { get; } = new Dictionary<LeaderContentAngleStyle, string>
    {
      { LeaderContentAngleStyle.Horizontal, Localization.LocalizeString("Horizontal", 1145) },
      { LeaderContentAngleStyle.Aligned, Localization.LocalizeString("Aligned", 1146) },
      { LeaderContentAngleStyle.Rotated, Localization.LocalizeString("Rotated", 1147) }
    };

    public static Dictionary<LeaderCurveStyle, string> LeaderCurveStyleDescriptions { get; } = new Dictionary<LeaderCurveStyle, string>
    {
      { LeaderCurveStyle.None, Localization.LocalizeString("None", 1148) },
      { LeaderCurveStyle.Polyline, Localization.LocalizeString("Polyline", 1149) },
      { LeaderCurveStyle.Spline, Localization.LocalizeString("Curve", 1150) }
    };

    public static Dictionary<CenterMarkStyle, string> CentermarkStyleDescriptions { get; } = new Dictionary<CenterMarkStyle, string>
    {
      { CenterMarkStyle.None, Localization.LocalizeString("None", 1151) },
      { CenterMarkStyle.Mark, Localization.LocalizeString("Mark", 1152) },
      { CenterMarkStyle.MarkAndLines, Localization.LocalizeString("Mark and lines", 1153) }
    };

    public static Dictionary<ArrowFit, string> FixArrowDescriptions { get; } = new Dictionary<ArrowFit, string>
    {
      { ArrowFit.Auto, Localization.LocalizeString("Auto", 1154) },
      { ArrowFit.ArrowsInside, Localization.LocalizeString("Arrows inside", 1155) },
      { ArrowFit.ArrowsOutside, Localization.LocalizeString("Arrows outside", 1156) }
    };

    public static Dictionary<TextFit, string> FixTextDescriptions { get; } = new Dictionary<TextFit, string>
    {
      { TextFit.Auto, Localization.LocalizeString("Auto", 1157) },
      { TextFit.TextInside, Localization.LocalizeString("Text inside", 1158) },
      { TextFit.TextRight, Localization.LocalizeString("Text right", 1159) },
      { TextFit.TextLeft, Localization.LocalizeString("Text left", 1160) },
      { TextFit.TextHintRight, Localization.LocalizeString("Text hint right", 1161) },
      { TextFit.TextHintLeft, Localization.LocalizeString("Text hint left", 1162) }
    };

    /// <summary>Tolerance resolutions: the list position is the number of decimal places.</summary>
    public static string[] ToleranceLinearResolutions { get; } = Resolutions(7);

    /// <summary>
    /// Builds decimal resolution labels, where position i shows one unit in the i-th decimal place.
    /// </summary>
    static string[] Resolutions(int count)
    {
      // Resolutions(4) gives "1", "0.1", "0.01", "0.001": for i = 2 the value 0.01 is formatted
      // with "0.00". The invariant culture keeps a period whatever the user's locale.
      return Enumerable.Range(0, count).Select(i => i == 0 ? "1" : (1.0 / Math.Pow(10, i)).ToString("0." + new string('0', i), System.Globalization.CultureInfo.InvariantCulture)).ToArray();
    }
    #endregion

    #region text
    public string FontName
    {
      // A style without a font reads as a null name, and the bold and italic getters then read
      // false.
      get => m_style.Font?.QuartetName;
      set
      {
        // Empty names are ignored, as is a repeated name, so choosing the same face again does not
        // rebuild the font.
        if (string.IsNullOrEmpty(value) || value == FontName)
          return;
        // The font is rebuilt with the current bold, italic and underline settings, so switching
        // the face keeps them. FontName, FontBold and FontItalic assign the font directly instead
        // of through Set, so the Modified flag and the DataContextIsChaning guard are not involved
        // in them.
        m_style.Font = new Font(value, FontBold ? Font.FontWeight.Bold : Font.FontWeight.Normal, FontItalic ? Font.FontStyle.Italic : Font.FontStyle.Upright, FontUnderlined, false);
        RaisePropertyChanged(string.Empty);
      }
    }
    public IEnumerable<object> FontQuartets => Font.InstalledFontsAsQuartets().Cast<object>();
    public bool FontBold
    {
      get => m_style.Font?.Bold ?? false;
      // Bold is changed by building a new Font with the same name and italic setting, because the
      // weight is a constructor argument.
      set { if (value != FontBold) { m_style.Font = new Font(FontName, value ? Font.FontWeight.Bold : Font.FontWeight.Normal, FontItalic ? Font.FontStyle.Italic : Font.FontStyle.Upright, FontUnderlined, false); RaisePropertyChanged(); } }
    }
    public bool FontItalic
    {
      get => m_style.Font?.Italic ?? false;
      set { if (value != FontItalic) { m_style.Font = new Font(FontName, FontBold ? Font.FontWeight.Bold : Font.FontWeight.Normal, value ? Font.FontStyle.Italic : Font.FontStyle.Upright, FontUnderlined, false); RaisePropertyChanged(); } }
    }
    public bool FontUnderlined
    {
      // Underline is a setting of the style, not of the font, so unlike bold and italic it goes
      // through Set.
      get => m_style.TextUnderlined;
      set => Set(m_style.TextUnderlined, value, v => m_style.TextUnderlined = v);
    }
    public bool IsBoldChangeable => true;
    public bool IsItalicChangeable => true;
    public double TextHeight { get => m_style.TextHeight; set => Set(m_style.TextHeight, value, v => m_style.TextHeight = v); }
    public double TextGap { get => m_style.TextGap; set => Set(m_style.TextGap, value, v => m_style.TextGap = v); }
    public bool DrawForward { get => m_style.DrawForward; set => Set(m_style.DrawForward, value, v => m_style.DrawForward = v); }
    public bool Kerning { get => m_style.UseKerning; set => Set(m_style.UseKerning, value, v => m_style.UseKerning = v); }
    public double LineSpaceScale { get => m_style.LineSpaceScale; set => Set(m_style.LineSpaceScale, value, v => m_style.LineSpaceScale = v); }
    public bool TextHorizontalToView
    {
      // Any orientation other than InView reads as false. Writing false stores InPlane.
      get => m_style.TextOrientation == TextOrientation.InView;
      set => Set(TextHorizontalToView, value, v => m_style.TextOrientation = v ? TextOrientation.InView : TextOrientation.InPlane);
    }
    /// <summary>0 left, 1 center, 2 right.</summary>
    public int TextHorizontalAlignmentIndex
    {
      // The index is the enum value cast to int and written back by casting, so the list order
      // must follow the enum order.
      get => (int)m_style.TextHorizontalAlignment;
      set => Set(TextHorizontalAlignmentIndex, value, v => m_style.TextHorizontalAlignment = (TextHorizontalAlignment)v);
    }
    public int TextVerticalAlignmentIndex
    {
      get => (int)m_style.TextVerticalAlignment;
      set => Set(TextVerticalAlignmentIndex, value, v => m_style.TextVerticalAlignment = (TextVerticalAlignment)v);
    }
    public TextFit FitText { get => m_style.FitText; set => Set(m_style.FitText, value, v => m_style.FitText = v); }

    public IEnumerable<object> MaskTypeList => new object[] { Localization.LocalizeString("Background color", 1163), Localization.LocalizeString("Solid color", 1164) };
    public int SelectedMaskTypeIndex
    {
      // Index 0 means no mask. An index above 0 means the mask is drawn with MaskColorSource at
      // index minus one; for example 2 stores DrawTextMask true and (MaskType)1.
      get => m_style.DrawTextMask ? (int)m_style.MaskColorSource + 1 : 0;
      set
      {
        if (value == SelectedMaskTypeIndex)
          return;
        // Setting index 0 only turns the mask off and leaves MaskColorSource as it was, so turning
        // the mask on again shows the earlier source.
        m_style.DrawTextMask = value > 0;
        if (value > 0)
          m_style.MaskColorSource = (MaskType)(value - 1);
        RaisePropertyChanged();
        // MaskTypeIsMaskColor depends on both fields written here, so it is announced as well.
        RaisePropertyChanged(nameof(MaskTypeIsMaskColor));
      }
    }
    public bool MaskTypeIsMaskColor => m_style.DrawTextMask && m_style.MaskColorSource == MaskType.MaskColor;
    public Eto.Drawing.Color EtoMaskColor
    {
      // The color passes between System.Drawing and Eto through its packed ARGB value, so alpha is
      // kept.
      get => Eto.Drawing.Color.FromArgb(m_style.MaskColor.ToArgb());
      set => Set(EtoMaskColor, value, v => m_style.MaskColor = System.Drawing.Color.FromArgb(v.ToArgb()));
    }
    public double MaskOffset { get => m_style.MaskOffset; set => Set(m_style.MaskOffset, value, v => m_style.MaskOffset = v); }
    public MaskFrame SelectedMaskFrame { get => m_style.MaskFrameType; set => Set(m_style.MaskFrameType, value, v => m_style.MaskFrameType = v); }
    #endregion

    #region dimension lines
    public TextLocation DimTextLocation { get => m_style.DimTextLocation; set => Set(m_style.DimTextLocation, value, v => m_style.DimTextLocation = v); }
    public LeaderContentAngleStyle DimTextAlignment { get => m_style.DimTextAngleType; set => Set(m_style.DimTextAngleType, value, v => m_style.DimTextAngleType = v); }
    public bool DimHorizontalToView
    {
      get => m_style.DimTextOrientation == TextOrientation.InView;
      set => Set(DimHorizontalToView, value, v => m_style.DimTextOrientation = v ? TextOrientation.InView : TextOrientation.InPlane);
    }
    public TextLocation DimRadialTextLocation { get => m_style.DimRadialTextLocation; set => Set(m_style.DimRadialTextLocation, value, v => m_style.DimRadialTextLocation = v); }
    public LeaderContentAngleStyle DimRadialTextAlignment { get => m_style.DimRadialTextAngleType; set => Set(m_style.DimRadialTextAngleType, value, v => m_style.DimRadialTextAngleType = v); }
    public bool DimRadialHorizontalToView
    {
      get => m_style.DimRadialTextOrientation == TextOrientation.InView;
      set => Set(DimRadialHorizontalToView, value, v => m_style.DimRadialTextOrientation = v ? TextOrientation.InView : TextOrientation.InPlane);
    }
    public double DimensionLineExtension { get => m_style.DimensionLineExtension; set => Set(m_style.DimensionLineExtension, value, v => m_style.DimensionLineExtension = v); }
    public double ExtensionLineExtension { get => m_style.ExtensionLineExtension; set => Set(m_style.ExtensionLineExtension, value, v => m_style.ExtensionLineExtension = v); }
    public double ExtensionLineOffset { get => m_style.ExtensionLineOffset; set => Set(m_style.ExtensionLineOffset, value, v => m_style.ExtensionLineOffset = v); }
    public bool FixedLengthExtension { get => m_style.FixedExtensionOn; set => Set(m_style.FixedExtensionOn, value, v => m_style.FixedExtensionOn = v); }
    public double FixedExtensionLength { get => m_style.FixedExtensionLength; set => Set(m_style.FixedExtensionLength, value, v => m_style.FixedExtensionLength = v); }
    public double BaselineSpacing { get => m_style.BaselineSpacing; set => Set(m_style.BaselineSpacing, value, v => m_style.BaselineSpacing = v); }
    public double CentermarkSize { get => m_style.CentermarkSize; set => Set(m_style.CentermarkSize, value, v => m_style.CentermarkSize = v); }
    public CenterMarkStyle CentermarkStyle { get => m_style.CenterMarkType; set => Set(m_style.CenterMarkType, value, v => m_style.CenterMarkType = v); }
    /// <summary>0 is period, 1 is comma.</summary>
    public int DecimalSeparatorIndex
    {
      // Any separator other than a comma reads as index 0, and any index other than 1 writes a
      // period; for example 5 writes '.'.
      get => m_style.DecimalSeparator == ',' ? 1 : 0;
      set => Set(DecimalSeparatorIndex, value, v => m_style.DecimalSeparator = v == 1 ? ',' : '.');
    }
    /// <summary>
    /// The dimension line options read and write the style's arrow suppression settings.
    /// </summary>
    public bool SuppressDimLine1 { get => m_style.SuppressArrow1; set => Set(m_style.SuppressArrow1, value, v => m_style.SuppressArrow1 = v); }
    public bool SuppressDimLine2 { get => m_style.SuppressArrow2; set => Set(m_style.SuppressArrow2, value, v => m_style.SuppressArrow2 = v); }
    public bool SuppressExtension1 { get => m_style.SuppressExtension1; set => Set(m_style.SuppressExtension1, value, v => m_style.SuppressExtension1 = v); }
    public bool SuppressExtension2 { get => m_style.SuppressExtension2; set => Set(m_style.SuppressExtension2, value, v => m_style.SuppressExtension2 = v); }
    #endregion

    #region arrows
    public double ArrowSize { get => m_style.ArrowLength; set => Set(m_style.ArrowLength, value, v => m_style.ArrowLength = v); }
    public double LeaderArrowSize { get => m_style.LeaderArrowLength; set => Set(m_style.LeaderArrowLength, value, v => m_style.LeaderArrowLength = v); }
    public double ClippingArrowSize { get => m_style.ClippingArrowLength; set => Set(m_style.ClippingArrowLength, value, v => m_style.ClippingArrowLength = v); }
    /// <summary>
    /// The enabled flag of the block list is raised after every assignment, because it depends on
    /// whether the arrow type is UserBlock.
    /// </summary>
    public ArrowType ArrowheadType1 { get => m_style.ArrowType1; set { Set(m_style.ArrowType1, value, v => m_style.ArrowType1 = v); RaisePropertyChanged(nameof(ArrowBlockList1Enabled)); } }
    public ArrowType ArrowheadType2 { get => m_style.ArrowType2; set { Set(m_style.ArrowType2, value, v => m_style.ArrowType2 = v); RaisePropertyChanged(nameof(ArrowBlockList2Enabled)); } }
    public ArrowType LeaderArrowheadType { get => m_style.LeaderArrowType; set { Set(m_style.LeaderArrowType, value, v => m_style.LeaderArrowType = v); RaisePropertyChanged(nameof(LeaderArrowBlockListEnabled)); } }
    public ClippingArrowType ClippingArrowheadType1 { get => m_style.ClippingArrowType1; set => Set(m_style.ClippingArrowType1, value, v => m_style.ClippingArrowType1 = v); }
    public ClippingArrowType ClippingArrowheadType2 { get => m_style.ClippingArrowType2; set => Set(m_style.ClippingArrowType2, value, v => m_style.ClippingArrowType2 = v); }
    public ArrowFit FitArrow { get => m_style.FitArrow; set => Set(m_style.FitArrow, value, v => m_style.FitArrow = v); }
    public bool ForceDimensionLineBetweenExtensionLines { get => m_style.ForceDimensionLineBetweenExtensionLines; set => Set(m_style.ForceDimensionLineBetweenExtensionLines, value, v => m_style.ForceDimensionLineBetweenExtensionLines = v); }

    /// <summary>The document's block definitions an arrowhead can be drawn with (InsertInstanceOptions), shared by the styles of a list.</summary>
    public IEnumerable<object> ArrowBlockList { get; set; }
    /// <summary>
    /// Only InsertInstanceOptions entries count. An unset list gives an empty array, so the block
    /// index properties then read -1.
    /// </summary>
    InsertInstanceOptions[] ArrowBlocks => ArrowBlockList?.OfType<InsertInstanceOptions>().ToArray() ?? new InsertInstanceOptions[0];
    public bool ArrowBlockList1Enabled => m_style.ArrowType1 == ArrowType.UserBlock;
    public bool ArrowBlockList2Enabled => m_style.ArrowType2 == ArrowType.UserBlock;
    public bool LeaderArrowBlockListEnabled => m_style.LeaderArrowType == ArrowType.UserBlock;
    public int ArrowBlockListSelectedIndex1 { get => BlockIndex(m_style.ArrowBlockId1); set => Set(ArrowBlockListSelectedIndex1, value, v => m_style.ArrowBlockId1 = BlockId(v)); }
    public int ArrowBlockListSelectedIndex2 { get => BlockIndex(m_style.ArrowBlockId2); set => Set(ArrowBlockListSelectedIndex2, value, v => m_style.ArrowBlockId2 = BlockId(v)); }
    public int LeaderArrowBlockListSelectedIndex { get => BlockIndex(m_style.LeaderArrowBlockId); set => Set(LeaderArrowBlockListSelectedIndex, value, v => m_style.LeaderArrowBlockId = BlockId(v)); }
    /// <summary>
    /// The result is -1 when the stored id matches no block in the list, including Guid.Empty.
    /// </summary>
    int BlockIndex(Guid id) => Array.FindIndex(ArrowBlocks, d => d.Id == id);
    Guid BlockId(int index)
    {
      var blocks = ArrowBlocks;
      // An index outside the list stores Guid.Empty; for example -1, or 3 in a list of three
      // blocks. That id reads back as -1 unless a block has an empty id.
      return index >= 0 && index < blocks.Length ? blocks[index].Id : Guid.Empty;
    }
    #endregion

    #region length units
    public double LengthFactor { get => m_style.LengthFactor; set => Set(m_style.LengthFactor, value, v => m_style.LengthFactor = v); }
    public double AltLengthFactor { get => m_style.AlternateLengthFactor; set => Set(m_style.AlternateLengthFactor, value, v => m_style.AlternateLengthFactor = v); }
    public int LengthResolution { get => m_style.LengthResolution; set => Set(m_style.LengthResolution, value, v => m_style.LengthResolution = v); }
    public int AltLengthResolution { get => m_style.AlternateLengthResolution; set => Set(m_style.AlternateLengthResolution, value, v => m_style.AlternateLengthResolution = v); }
    public double LengthRoundOff { get => m_style.Roundoff; set => Set(m_style.Roundoff, value, v => m_style.Roundoff = v); }
    public double AltLengthRoundOff { get => m_style.AlternateRoundoff; set => Set(m_style.AlternateRoundoff, value, v => m_style.AlternateRoundoff = v); }
    public string Prefix { get => m_style.Prefix; set => Set(m_style.Prefix, value, v => m_style.Prefix = v); }
    public string Suffix { get => m_style.Suffix; set => Set(m_style.Suffix, value, v => m_style.Suffix = v); }
    public string AltPrefix { get => m_style.AlternatePrefix; set => Set(m_style.AlternatePrefix, value, v => m_style.AlternatePrefix = v); }
    public string AltSuffix { get => m_style.AlternateSuffix; set => Set(m_style.AlternateSuffix, value, v => m_style.AlternateSuffix = v); }
    public bool AltUnitsDisplay
    {
      get => m_style.AlternateUnitsDisplay;
      // AltDimensionLengthDisplayCanBeZeroSuppressedAntAltUnitsDisplay includes this flag, so it
      // is announced after every assignment.
      set { Set(m_style.AlternateUnitsDisplay, value, v => m_style.AlternateUnitsDisplay = v); RaisePropertyChanged(nameof(AltDimensionLengthDisplayCanBeZeroSuppressedAntAltUnitsDisplay)); }
    }
    public bool AlternateBelowLine { get => m_style.AlternateBelowLine; set => Set(m_style.AlternateBelowLine, value, v => m_style.AlternateBelowLine = v); }
    public double StackHeightScale { get => m_style.StackHeightScale; set => Set(m_style.StackHeightScale, value, v => m_style.StackHeightScale = v); }
    public StackDisplayFormat StackFormat { get => m_style.StackFractionFormat; set => Set(m_style.StackFractionFormat, value, v => m_style.StackFractionFormat = v); }

    /// <summary>Keys are the LengthDisplay names.</summary>
    public string PrimaryDimensionLengthDisplay
    {
      get => m_style.DimensionLengthDisplay.ToString();
      set
      {
        // Strings that are not LengthDisplay names are ignored, as is the current format, so
        // nothing is raised for them.
        if (Enum.TryParse(value, out LengthDisplay display) && display != m_style.DimensionLengthDisplay)
        {
          m_style.DimensionLengthDisplay = display;
          RaisePropertyChanged();
          // The zero suppression flag and option list depend on the format, so both are announced
          // for the panels to rebuild.
          RaisePropertyChanged(nameof(PrimaryDimensionLengthDisplayCanBeZeroSuppressed));
          RaisePropertyChanged(nameof(ZeroSuppressionOptions));
        }
      }
    }
    public string AltDimensionLengthDisplay
    {
      get => m_style.AlternateDimensionLengthDisplay.ToString();
      set
      {
        if (Enum.TryParse(value, out LengthDisplay display) && display != m_style.AlternateDimensionLengthDisplay)
        {
          m_style.AlternateDimensionLengthDisplay = display;
          RaisePropertyChanged();
          // Like the primary format, this announces the dependent flag and the alternate option
          // list that follow the alternate format.
          RaisePropertyChanged(nameof(AltDimensionLengthDisplayCanBeZeroSuppressedAntAltUnitsDisplay));
          RaisePropertyChanged(nameof(AltZeroSuppressionOptions));
        }
      }
    }
    /// <summary>Fractional inches show no zeros to suppress.</summary>
    static bool CanBeZeroSuppressed(LengthDisplay display) => display != LengthDisplay.InchesFractional;
    public bool PrimaryDimensionLengthDisplayCanBeZeroSuppressed => CanBeZeroSuppressed(m_style.DimensionLengthDisplay);
    /// <summary>
    /// The alternate suppression is offered only when alternate units are shown and their format
    /// can be zero suppressed.
    /// </summary>
    public bool AltDimensionLengthDisplayCanBeZeroSuppressedAntAltUnitsDisplay => m_style.AlternateUnitsDisplay && CanBeZeroSuppressed(m_style.AlternateDimensionLengthDisplay);

    /// <summary>Feet and inches suppress zero feet or zero inches; the other formats leading or trailing zeros.</summary>
    static IEnumerable<object> ZeroSuppressionOptionsFor(LengthDisplay display)
    {
      // None always comes first, followed by three options that depend on the format, so each list
      // has four entries.
      var options = new List<ZeroSuppressionOption> { new ZeroSuppressionOption(ZeroSuppression.None, Localization.LocalizeString("None", 1165)) };
      if (display == LengthDisplay.FeetAndInches)
      {
        // For FeetAndInches the list is None, SuppressZeroFeet, SuppressZeroInches,
        // SuppressZeroFeetAndZeroInches; any other format gets the leading and trailing options.
        options.Add(new ZeroSuppressionOption(ZeroSuppression.SuppressZeroFeet, Localization.LocalizeString("Suppress zero feet", 1166)));
        options.Add(new ZeroSuppressionOption(ZeroSuppression.SuppressZeroInches, Localization.LocalizeString("Suppress zero inches", 1167)));
        options.Add(new ZeroSuppressionOption(ZeroSuppression.SuppressZeroFeetAndZeroInches, Localization.LocalizeString("Suppress zero feet and zero inches", 1168)));
      }
      else
      {
        options.Add(new ZeroSuppressionOption(ZeroSuppression.SuppressLeading, Localization.LocalizeString("Suppress leading", 1169)));
        options.Add(new ZeroSuppressionOption(ZeroSuppression.SuppressTrailing, Localization.LocalizeString("Suppress trailing", 1170)));
        options.Add(new ZeroSuppressionOption(ZeroSuppression.SuppressLeadingAndTrailing, Localization.LocalizeString("Suppress leading and trailing", 1171)));
      }
      return options;
    }
    /// <summary>The length display formats the unit lists offer.</summary>
    public IEnumerable<object> DimensionLengthDisplayInfos { get; } = Enum.GetValues(typeof(LengthDisplay)).Cast<LengthDisplay>().Select(d => new Rhino.UI.Annotations.DimensionLengthDisplayInfo(d)).ToArray();
    /// <summary>
    /// A new list is built on each read, so it follows the current length display format without
    /// caching.
    /// </summary>
    public IEnumerable<object> ZeroSuppressionOptions => ZeroSuppressionOptionsFor(m_style.DimensionLengthDisplay);
    public IEnumerable<object> AltZeroSuppressionOptions => ZeroSuppressionOptionsFor(m_style.AlternateDimensionLengthDisplay);
    /// <summary>The key (ZeroSuppressionOption.Id) of the primary zero suppression.</summary>
    public string LengthSuppressionOption
    {
      get => m_style.ZeroSuppress.ToString();
      // Unparseable keys are ignored. A parsed value goes through Set, which announces
      // LengthSuppressionOption.
      set { if (Enum.TryParse(value, out ZeroSuppression zs)) Set(m_style.ZeroSuppress, zs, v => m_style.ZeroSuppress = v); }
    }
    public string LengthAlternateSuppressionOption
    {
      get => m_style.AlternateZeroSuppress.ToString();
      set { if (Enum.TryParse(value, out ZeroSuppression zs)) Set(m_style.AlternateZeroSuppress, zs, v => m_style.AlternateZeroSuppress = v); }
    }

    /// <summary>Resolutions of a length format: fractions for fractional inches, decimals otherwise.</summary>
    static IEnumerable<object> LinearResolutions(LengthDisplay display)
    {
      // Both fractional inches and feet and inches get fractions built by shifting 1: index 3
      // gives 1 << 3 = 8, shown as "1/8". The eight entries run from "1" to "1/128".
      if (display == LengthDisplay.InchesFractional || display == LengthDisplay.FeetAndInches)
        return Enumerable.Range(0, 8).Select(i => (object)(i == 0 ? "1" : "1/" + (1 << i)));
      // Decimal formats get nine entries, from "1" to "0.00000001".
      return Resolutions(9);
    }
    public IEnumerable<object> PrimaryLinearResolutions => LinearResolutions(m_style.DimensionLengthDisplay);
    public IEnumerable<object> AlternateLinearResolutions => LinearResolutions(m_style.AlternateDimensionLengthDisplay);
    #endregion

    #region angular units
    public AngleDisplayFormat AngleFormat { get => m_style.AngleFormat; set => Set(m_style.AngleFormat, value, v => m_style.AngleFormat = v); }
    /// <summary>
    /// Seven decimal labels, from "1" to "0.000001", built again on each read.
    /// </summary>
    public IEnumerable<object> AngleResolutions => Resolutions(7);
    public int AngleResolution { get => m_style.AngleResolution; set => Set(m_style.AngleResolution, value, v => m_style.AngleResolution = v); }
    public double AngleRoundOff { get => m_style.AngularRoundoff; set => Set(m_style.AngularRoundoff, value, v => m_style.AngularRoundoff = v); }
    public ZeroSuppression AngleZeroSuppress { get => m_style.AngleZeroSuppress; set => Set(m_style.AngleZeroSuppress, value, v => m_style.AngleZeroSuppress = v); }
    #endregion

    #region tolerance
    public ToleranceDisplayFormat ToleranceFormat
    {
      get => m_style.ToleranceFormat;
      set
      {
        Set(m_style.ToleranceFormat, value, v => m_style.ToleranceFormat = v);
        // Both flags depend on the tolerance format, so they are announced after every assignment.
        RaisePropertyChanged(nameof(IsToleranceDefined));
        RaisePropertyChanged(nameof(IsToleranceDefinedAndIsNotSymmetrical));
      }
    }
    public bool IsToleranceDefined => m_style.ToleranceFormat != ToleranceDisplayFormat.None;
    /// <summary>
    /// Symmetrical tolerances have a single value, so this flag is false for them and for None.
    /// </summary>
    public bool IsToleranceDefinedAndIsNotSymmetrical => IsToleranceDefined && m_style.ToleranceFormat != ToleranceDisplayFormat.Symmetrical;
    public int ToleranceResolution
    {
      get => m_style.ToleranceResolution;
      set
      {
        Set(m_style.ToleranceResolution, value, v => m_style.ToleranceResolution = v);
        // The stepper precision and increment follow the resolution, so both are announced.
        RaisePropertyChanged(nameof(PlusMinusToleranceResolutionDecimalPlaces));
        RaisePropertyChanged(nameof(PlusMinusToleranceResolutionIncrement));
      }
    }
    public int AltToleranceResolution { get => m_style.AlternateToleranceResolution; set => Set(m_style.AlternateToleranceResolution, value, v => m_style.AlternateToleranceResolution = v); }
    /// <summary>The tolerance value steppers show as many decimal places as the tolerance resolution.</summary>
    public int PlusMinusToleranceResolutionDecimalPlaces => Math.Max(0, m_style.ToleranceResolution);
    /// <summary>
    /// Ten to the minus number of places: 3 places give an increment of 0.001, and 0 places give 1.
    /// </summary>
    public double PlusMinusToleranceResolutionIncrement => Math.Pow(10, -PlusMinusToleranceResolutionDecimalPlaces);
    public double ToleranceUpperValue { get => m_style.ToleranceUpperValue; set => Set(m_style.ToleranceUpperValue, value, v => m_style.ToleranceUpperValue = v); }
    public double ToleranceLowerValue { get => m_style.ToleranceLowerValue; set => Set(m_style.ToleranceLowerValue, value, v => m_style.ToleranceLowerValue = v); }
    public double ToleranceHeightScale { get => m_style.ToleranceHeightScale; set => Set(m_style.ToleranceHeightScale, value, v => m_style.ToleranceHeightScale = v); }
    #endregion

    #region leaders
    public LeaderCurveStyle LeaderCurveStyle { get => m_style.LeaderCurveType; set => Set(m_style.LeaderCurveType, value, v => m_style.LeaderCurveType = v); }
    public bool LeaderHasLanding { get => m_style.LeaderHasLanding; set => Set(m_style.LeaderHasLanding, value, v => m_style.LeaderHasLanding = v); }
    public double LeaderLandingLength { get => m_style.LeaderLandingLength; set => Set(m_style.LeaderLandingLength, value, v => m_style.LeaderLandingLength = v); }
    public bool LeaderHorizontalToView
    {
      get => m_style.LeaderTextOrientation == TextOrientation.InView;
      set
      {
        Set(LeaderHorizontalToView, value, v => m_style.LeaderTextOrientation = v ? TextOrientation.InView : TextOrientation.InPlane);
        // The negated flag is announced with it, so bindings that enable on the opposite state
        // stay in step.
        RaisePropertyChanged(nameof(notLeaderHorizontalToView));
      }
    }
    public bool notLeaderHorizontalToView => !LeaderHorizontalToView;
    /// <summary>0 left, 1 center, 2 right.</summary>
    public int LeaderHorizontalAlignmentIndex
    {
      get => (int)m_style.LeaderTextHorizontalAlignment;
      // Cast as for the text alignment index, so 0, 1 and 2 follow the TextHorizontalAlignment
      // order.
      set => Set(LeaderHorizontalAlignmentIndex, value, v => m_style.LeaderTextHorizontalAlignment = (TextHorizontalAlignment)v);
    }
    public TextVerticalAlignment LeaderAttachStyle { get => m_style.LeaderTextVerticalAlignment; set => Set(m_style.LeaderTextVerticalAlignment, value, v => m_style.LeaderTextVerticalAlignment = v); }
    public LeaderContentAngleStyle LeaderTextAlignment { get => m_style.LeaderContentAngleType; set => Set(m_style.LeaderContentAngleType, value, v => m_style.LeaderContentAngleType = v); }
    #endregion

    /// <summary>
    /// CallerMemberName fills in the calling property's name, so a call from TextHeight announces
    /// "TextHeight".
    /// </summary>
    bool Set<T>(T current, T value, Action<T> setter, [CallerMemberName] string propertyName = null)
    {
      // Writes that a panel pushes while DataContextIsChaning is set are dropped. Otherwise
      // Modified is set only when SetProperty returns true.
      if (DataContextIsChaning || !SetProperty(current, value, setter, propertyName))
        return false;
      Modified = true;
      return true;
    }
  }
}
