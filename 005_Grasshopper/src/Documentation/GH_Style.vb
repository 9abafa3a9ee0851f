Namespace Grasshopper.Documentation
  ''' <summary>
  ''' The formatting a GH_Format node gives its content in the HTML output.
  ''' </summary>
  Public Enum GH_Style
    ''' <summary>No formatting: the content is emitted bare.</summary>
    None
    WeakEmphasis
    StrongEmphasis
    Monospaced
    Boxed
    ChapterHeader
    ParagraphHeader
  End Enum
End Namespace
