// Stand-in for the host's view model of the annotation (text, leader and dimension) editors: the annotation being
// edited (for document objects a copy, committed to them on request), and the application-wide choice of how a
// font picked in the editor applies to rich text.
using System;
using System.Collections.Generic;
using System.Linq;
using Rhino.DocObjects;
using Rhino.Geometry;

namespace Rhino.UI.ViewModels
{
  public class AnnotationViewModel : ViewModel
  {
    readonly RhinoObject[] m_objects;
    AnnotationBase m_annotation;
    double m_wrap_width;

    /// <summary>Edits annotations of the document: the editor works on a copy of the first one's annotation, and
    /// CommitTextString writes its text to every object.</summary>
    public AnnotationViewModel(uint id, RhinoDoc doc, RhinoObject[] objects, Cep cep)
    {
      Document = doc;
      m_objects = objects ?? new RhinoObject[0];
      Mode = cep;
      m_annotation = m_objects.Length > 0 ? (m_objects[0].Geometry as AnnotationBase)?.Duplicate() as AnnotationBase : null;
      m_wrap_width = InitialWrapWidth(m_annotation);
    }

    /// <summary>Edits an annotation not in the document yet: the editor changes it directly.</summary>
    public AnnotationViewModel(uint id, RhinoDoc doc, AnnotationBase annotation, DimensionStyle dimstyle)
    {
      Document = doc;
      m_objects = new RhinoObject[0];
      Mode = Cep.On;
      m_annotation = annotation;
      if (annotation != null && dimstyle != null && annotation.DimensionStyleId == Guid.Empty) annotation.ParentDimensionStyle = dimstyle;
      m_wrap_width = InitialWrapWidth(annotation);
    }

    static double InitialWrapWidth(AnnotationBase a) { return a != null && a.TextIsWrapped && a.FormatWidth > 0 ? a.FormatWidth : double.MaxValue; }

    public RhinoDoc Document { get; }
    public Cep Mode { get; }
    /// <summary>The annotation being edited (for document objects, the working copy).</summary>
    public AnnotationBase Annotation => m_annotation;
    public RhinoObject[] Objects => m_objects;

    /// <summary>The annotation's text.</summary>
    public string TextString
    {
      get => m_annotation?.PlainText ?? string.Empty;
      set
      {
        if (m_annotation == null || m_annotation.PlainText == (value ?? string.Empty)) return;
        m_annotation.PlainText = value;
        RaisePropertyChanged(nameof(TextString));
        RaisePropertyChanged(nameof(PlainText));
      }
    }
    public string PlainText { get => TextString; set => TextString = value; }
    public string PlainTextWithFields => m_annotation?.PlainTextWithFields ?? string.Empty;
    public bool TextStringIsNullOrWhiteSpace => string.IsNullOrWhiteSpace(TextString);

    /// <summary>The width text wraps at; text narrower than it is not wrapped.</summary>
    public double WrapWidth { get => m_wrap_width; set => SetProperty(value, ref m_wrap_width); }

    public double TextHeight
    {
      get => m_annotation?.TextHeight ?? 0.0;
      set { if (m_annotation == null || m_annotation.TextHeight == value) return; m_annotation.TextHeight = value; RaisePropertyChanged(nameof(TextHeight)); }
    }
    public bool IsTextHeightOverridden => m_annotation != null && m_annotation.IsPropertyOverridden(DimensionStyle.Field.TextHeight);
    public double TextRotationDegrees
    {
      get => m_annotation?.TextRotationDegrees ?? 0.0;
      set { if (m_annotation == null) return; m_annotation.TextRotationDegrees = value; RaisePropertyChanged(nameof(TextRotationDegrees)); }
    }

    public DimensionStyle ParentDimensionStyle => m_annotation?.ParentDimensionStyle;
    /// <summary>The style the annotation follows, by name; a name no style has leaves it.</summary>
    public string ParentDimensionStyleName
    {
      get => ParentDimensionStyle?.Name;
      set
      {
        var style = Document?.DimStyles.FindName(value);
        if (style == null || m_annotation == null) return;
        m_annotation.ParentDimensionStyle = style;
        RaisePropertyChanged(nameof(ParentDimensionStyleName));
      }
    }
    public IEnumerable<string> AnnotationStyleNames => Document == null ? new string[0] : Document.DimStyles.Where(d => !d.IsDeleted).Select(d => d.Name).ToArray();

    /// <summary>0 no mask, 1 the background colour, 2 the mask colour.</summary>
    public int SelectedMaskTypeIndex
    {
      get => m_annotation == null || !m_annotation.MaskEnabled ? 0 : m_annotation.MaskColorSource == DimensionStyle.MaskType.MaskColor ? 2 : 1;
      set
      {
        if (m_annotation == null) return;
        m_annotation.MaskEnabled = value > 0;
        if (value > 0) m_annotation.MaskColorSource = value == 2 ? DimensionStyle.MaskType.MaskColor : DimensionStyle.MaskType.BackgroundColor;
        RaisePropertyChanged(nameof(SelectedMaskTypeIndex));
      }
    }
    public double MaskOffset
    {
      get => m_annotation?.MaskOffset ?? 0.0;
      set { if (m_annotation == null) return; m_annotation.MaskOffset = value; RaisePropertyChanged(nameof(MaskOffset)); }
    }
    public Eto.Drawing.Color EtoMaskColor
    {
      get { var c = m_annotation?.MaskColor ?? System.Drawing.Color.White; return Eto.Drawing.Color.FromArgb(c.R, c.G, c.B, c.A); }
      set { if (m_annotation == null) return; m_annotation.MaskColor = System.Drawing.Color.FromArgb(value.ToArgb()); RaisePropertyChanged(nameof(EtoMaskColor)); }
    }

    /// <summary>Tells the editor the document changed (styles added or renamed).</summary>
    public void UpdateDocument() { RaisePropertyChanged(nameof(AnnotationStyleNames)); }

    /// <summary>Writes the edited text (and the edited properties) to the document objects being edited.</summary>
    public void CommitTextString()
    {
      if (Document == null || m_annotation == null) return;
      foreach (var obj in m_objects)
      {
        if (!(obj.Geometry is AnnotationBase)) continue;
        var edited = (AnnotationBase)m_annotation.Duplicate();
        edited.Plane = ((AnnotationBase)obj.Geometry).Plane;
        Document.Objects.Replace(obj.Id, edited);
      }
    }

    /// <summary>Drops the edits not committed: the working copy is the first object's annotation again.</summary>
    public void CancelPreviewAndDiscardUncommittedChanges()
    {
      if (m_objects.Length == 0) return;
      var current = Document?.Objects.FindId(m_objects[0].Id) ?? m_objects[0];
      m_annotation = (current.Geometry as AnnotationBase)?.Duplicate() as AnnotationBase;
      RaisePropertyChanged(nameof(TextString));
    }

    /// <summary>How a font picked in the text editor is applied to the rich text; kept for the session.</summary>
    public static RtfFontApplyModes RtfFontApplyMode { get; set; } = RtfFontApplyModes.Selection;
  }
}
