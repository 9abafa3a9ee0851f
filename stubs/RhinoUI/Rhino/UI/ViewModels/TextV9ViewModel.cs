// Stand-in for the host's view model of the text editor (text engine V9): the text's alignment and font, and the
// options of text made into geometry (the TextObject command).
using System.Collections.Generic;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Rhino.UI.ViewModels
{
  public class TextV9ViewModel : AnnotationV9ViewModel
  {
    /// <summary>What text made into geometry becomes.</summary>
    public enum TextObjectTypes
    {
      Curves = 0,
      Surfaces = 1,
      GrayedViewport = 2,
      Extrusion = 3
    }

    public TextV9ViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep) : base(id, doc, objects, cep) { }
    public TextV9ViewModel(uint id, RhinoDoc doc, TextEntity text, DimensionStyle dimstyle) : base(id, doc, text, dimstyle) { }

    TextEntity Text => Annotation as TextEntity;

    public TextHorizontalAlignment? HorizontalAlignment
    {
      get => Text?.TextHorizontalAlignment;
      set { if (Text == null || !value.HasValue) return; Text.TextHorizontalAlignment = value.Value; RaisePropertyChanged(nameof(HorizontalAlignment)); }
    }
    public TextVerticalAlignment? VerticalAlignment
    {
      get => Text?.TextVerticalAlignment;
      set { if (Text == null || !value.HasValue) return; Text.TextVerticalAlignment = value.Value; RaisePropertyChanged(nameof(VerticalAlignment)); }
    }

    /// <summary>The installed font families (quartets) the editor offers.</summary>
    public IEnumerable<FontQuartet> FontQuartets => Font.InstalledFontsAsQuartets();
    /// <summary>The text's font family; setting it keeps the bold and italic state.</summary>
    public string SelectedFontQuartetName
    {
      get => Annotation?.Font?.QuartetName;
      set
      {
        if (Annotation == null || string.IsNullOrEmpty(value)) return;
        var font = Font.FromQuartetProperties(value, FontIsBold, FontIsItalic);
        if (font == null) return;
        Annotation.Font = font;
        RaisePropertyChanged(nameof(SelectedFontQuartetName));
      }
    }
    public bool FontIsBold => Annotation?.Font?.Bold ?? false;
    public bool FontIsItalic => Annotation?.Font?.Italic ?? false;

    int m_type;
    double m_thickness = 1.0, m_small_caps_scale = 80.0, m_spacing;
    bool m_grouping, m_glyph_grouping, m_single_stroke, m_small_caps, m_add_spacing, m_use_center, m_kerning, m_bold, m_italic;
    /// <summary>0 curves, 1 surfaces, 2 solids (polysurfaces), 3 extrusions.</summary>
    public int TextObjectType { get => m_type; set => SetProperty(value, ref m_type); }
    public double TextObjectThickness { get => m_thickness; set => SetProperty(value, ref m_thickness); }
    public bool TextObjectGrouping { get => m_grouping; set => SetProperty(value, ref m_grouping); }
    public bool TextObjectGlyphGrouping { get => m_glyph_grouping; set => SetProperty(value, ref m_glyph_grouping); }
    public bool TextObjectAllowSingleStroke { get => m_single_stroke; set => SetProperty(value, ref m_single_stroke); }
    public bool TextObjectMakeSmallCaps { get => m_small_caps; set => SetProperty(value, ref m_small_caps); }
    /// <summary>Height of small capitals in percent of the capitals.</summary>
    public double TextObjectSmallCapsScale { get => m_small_caps_scale; set => SetProperty(value, ref m_small_caps_scale); }
    public bool TextObjectAddSpacing { get => m_add_spacing; set => SetProperty(value, ref m_add_spacing); }
    public double TextObjectSpacing { get => m_spacing; set => SetProperty(value, ref m_spacing); }
    public bool TextObjectUseTextCenterToPosition { get => m_use_center; set => SetProperty(value, ref m_use_center); }
    public bool TextObjectUseKerning { get => m_kerning; set => SetProperty(value, ref m_kerning); }
    /// <summary>Bold and italic chosen on the command line for the text made into geometry.</summary>
    public bool TextObjectScriptedBold { get => m_bold; set => SetProperty(value, ref m_bold); }
    public bool TextObjectScriptedItalic { get => m_italic; set => SetProperty(value, ref m_italic); }
  }
}
