Imports System.ComponentModel
Imports System.Text

Namespace Grasshopper.Documentation
  ''' <summary>
  '''   Content collection is a special content container that contains a number
  '''   of IGH_Content objects. These objects are concatenated sequentially in
  '''   the final HTML output.
  ''' </summary>
  Public Class GH_ContentCollection
    Implements IGH_Content

    ''' <summary>
    ''' The reference is fixed, but the list stays mutable through Content.
    ''' </summary>
    Private ReadOnly m_content As New List(Of IGH_Content)()

    ''' <summary>
    '''   Gets the number of individual content items in this collection.
    ''' </summary>
    Public ReadOnly Property Count() As Integer
      Get
        Return m_content.Count
      End Get
    End Property

    ''' <summary>
    '''   Gets all content elements defined within this item.
    ''' </summary>
    Public ReadOnly Property Content() As List(Of IGH_Content)
      Get
        ' The live list is returned, so items added here appear in ToString output.
        Return m_content
      End Get
    End Property

    ''' <summary>
    '''   Gets an <see cref="IGH_Content"/> object by index.
    ''' </summary>
    ''' <param name="index">Index of item to retrieve.</param>
    Default Public ReadOnly Property Item(index As Integer) As IGH_Content
      Get
        Return m_content(index)
      End Get
    End Property


    ''' <summary>
    '''   Converts the complete collection to an HTML string. This includes all
    '''   child items and any contained collections.
    ''' </summary>
    ''' <returns>An HTML string.</returns>
    Public Overrides Function ToString() As String

      Dim sb As New System.Text.StringBuilder()
      ' Children are concatenated with no separator between them.
      For Each ic As IGH_Content In m_content
        sb.Append(ic.ToString())
      Next

      Return sb.ToString()
    End Function

  End Class

  ''' <summary>
  '''   A Paragraph is a grouping of content that has the property of being
  '''   visible when the user interface is about to collapse. A paragraph can
  '''   stand by itself as meaningfull, useful content.
  '''   <para>Paragraphs should normally be no more than a few lines long (though
  '''   some exceptions exist).</para>
  ''' </summary>
  Public Class GH_Paragraph
    Implements IGH_Content

    ''' <summary>
    ''' Create is the only way to build a paragraph, and it always sets this to a
    ''' GH_ContentCollection.
    ''' </summary>
    Private m_content As IGH_Content = Nothing

    Private Sub New()

    End Sub

#Region "construction"
    ''' <summary>
    '''   Creates a new GH_Paragraph instance with an optional content line.
    ''' </summary>
    ''' <param name="content">Single line of content.</param>
    ''' <returns>A GH_Paragraph object.</returns>
    Public Shared Function Create(content As String) As GH_Paragraph
      ' A null line becomes a single empty text node.
      Return Create(New String() {content})
    End Function
    ''' <summary>
    '''   Creates a new GH_Paragraph instance with an array of content lines.
    ''' </summary>
    ''' <param name="content">Array of content lines.</param>
    ''' <returns>A GH_Paragraph object.</returns>
    Public Shared Function Create(content As String()) As GH_Paragraph
      Dim node As New GH_ContentCollection()
      ' A null array gives an empty collection, so only the span tags are rendered.
      If content IsNot Nothing Then
        For Each item As String In content
          ' The lines are joined with nothing between them, so they run together unless they carry
          ' their own spacing or markup.
          node.Content.Add(GH_Text.Create(item))
        Next
      End If
      Return New GH_Paragraph() With {.m_content = node}
    End Function
#End Region

#Region "properties"

    ''' <summary>
    '''   Gets the paragraph's content container.
    ''' </summary>
    Public ReadOnly Property Content() As IGH_Content
      Get
        Return m_content
      End Get
    End Property

#End Region

#Region "methods"

    ''' <summary>
    '''   Converts the complete node to an HTML string. This includes all
    '''   child items.
    ''' </summary>
    ''' <returns>An HTML string.</returns>
    Public Overrides Function ToString() As String

      Dim sb As New StringBuilder()
      ' For lines "a" and "b", the output is "<span>", a newline, "ab", a newline, "</span>", then
      ' a final newline.
      sb.AppendLine("<span>")
      sb.Append(Content.ToString())

      sb.AppendLine()
      sb.AppendLine("</span>")

      Return sb.ToString()
    End Function

#End Region

  End Class

  ''' <summary>
  '''   Pure text object. This object is used extensively in all higher order
  '''   content (formatting, paragraphs, composite content). Most API users will
  '''   only ever need to use this class's <see cref="Create"/> function as a
  '''   means to define unstyled, plain text.
  ''' </summary>
  Public Class GH_Text
    Implements IGH_Content

    Private m_text As String

    Private Sub New()

    End Sub

    ''' <summary>
    '''   Creates a new text object with specific text. If text is null or empty
    '''   an empty text object is returned.
    ''' </summary>
    ''' <param name="text">Text to add to this node.</param>
    ''' <returns>A text node.</returns>
    Public Shared Function Create(text As String) As GH_Text
      Dim res As New GH_Text()
      ' Null is stored as an empty string, so Text and ToString never return Nothing.
      If String.IsNullOrEmpty(text) Then
        res.m_text = String.Empty
        Return res
      End If

      res.m_text = text
      Return res
    End Function

    ''' <summary>
    '''   Gets the contained text.
    ''' </summary>
    Public ReadOnly Property Text() As String
      Get
        Return m_text
      End Get
    End Property

    ''' <summary>
    '''   Converts this node to an HTML conform string. Does not transcribe
    '''   extraneous content.
    ''' </summary>
    ''' <returns>An HTML string.</returns>
    Public Overrides Function ToString() As String
      ' The text is returned as-is with no HTML escaping, so any markup characters in it reach the
      ' output unchanged.
      Return m_text
    End Function

  End Class

  ''' <summary>
  '''   Formatted content is text that is either bold, italic or another
  '''   combination of supported styles.
  ''' </summary>
  Public Class GH_Format
    Implements IGH_Content

    Private m_content As IGH_Content
    Private m_style As GH_Style

    Private Sub New()

    End Sub

    ''' <summary>
    '''   Creates a new formatted text object.
    ''' </summary>
    ''' <param name="content">Unformatted content.</param>
    ''' <param name="style">Styles applied to content.</param>
    ''' <returns>A format node.</returns>
    Public Shared Function Create(content As String, style As GH_Style) As GH_Format
      ' GH_Text.Create never returns Nothing, so this overload always has content.
      Return Create(GH_Text.Create(content), style)
    End Function
    ''' <summary>
    '''   Creates a new formatting object.
    ''' </summary>
    ''' <param name="content">Formatted content.</param>
    ''' <param name="style">Styles applied to content.</param>
    ''' <returns>A format node.</returns>
    Public Shared Function Create(content As IGH_Content, style As GH_Style) As GH_Format
      ' Content may be Nothing here; ToString then emits only the tags.
      Return New GH_Format() With {.m_content = content, .m_style = style}
    End Function

    ''' <summary>
    '''   Gets the contained content node.
    ''' </summary>
    Public ReadOnly Property Content() As IGH_Content
      Get
        Return m_content
      End Get
    End Property

    ''' <summary>
    '''   Gets the content style.
    ''' </summary>
    Public ReadOnly Property Style() As GH_Style
      Get
        Return m_style
      End Get
    End Property

    ''' <summary>
    '''   Converts this formatting node to an HTML string.
    ''' </summary>
    ''' <returns>A HTML formatted string.</returns>
    Public Overrides Function ToString() As String
      Dim prefix As String, suffix As String
      prefix = String.Empty
      suffix = String.Empty

      ' Any style not listed here adds no tags, and the content is emitted bare.
      Select Case m_style
        Case GH_Style.WeakEmphasis
          prefix = "<em>"
          suffix = "</em>"
          Exit Select
        Case GH_Style.StrongEmphasis
          prefix = "<strong>"
          suffix = "</strong>"
          Exit Select
        Case GH_Style.Monospaced
          prefix = "<code>"
          suffix = "</code>"
          Exit Select
        Case GH_Style.Boxed
          prefix = "<kbd>"
          suffix = "</kbd>"
          Exit Select
        Case GH_Style.ChapterHeader
          prefix = "<h1>"
          suffix = "</h1>"
          Exit Select
        Case GH_Style.ParagraphHeader
          prefix = "<h3>"
          suffix = "</h3>"
          Exit Select
      End Select

      If m_content Is Nothing Then Return prefix + suffix

      Return prefix + m_content.ToString() + suffix
    End Function

  End Class

  ''' <summary>
  '''   Represents either an ordered or unordered list of items.
  ''' </summary>
  Public Class GH_List
    Implements IGH_Content

    Private m_ordered As Boolean = False
    Private m_items As New List(Of IGH_Content)()

    Private Sub New()

    End Sub

    ''' <summary>
    '''   Creates a new list object.
    ''' </summary>
    ''' <param name="ordered">If true, the content is an ordered list of items.</param>
    ''' <returns>A new GH_List object.</returns>
    Public Shared Function Create(ordered As Boolean) As GH_List
      Return Create(ordered, Nothing)
    End Function
    ''' <summary>
    '''   Creates a new list object.
    ''' </summary>
    ''' <param name="ordered">If true, the content is an ordered list of items.</param>
    ''' <param name="items">Content items. Items are added in the supplied sequence.</param>
    ''' <returns>A new GH_List object.</returns>
    Public Shared Function Create(ordered As Boolean, items As IEnumerable(Of IGH_Content)) As GH_List
      Dim res As New GH_List()
      res.m_ordered = ordered
      If items IsNot Nothing Then
        ' The items are copied into the list when it is created; later changes to the source
        ' sequence are not seen, although edits made through Items are.
        res.m_items.AddRange(items)
      End If

      Return res
    End Function

    ''' <summary>
    '''   Returns true if the list is ordered or unordered.
    ''' </summary>
    Public ReadOnly Property Ordered() As Boolean
      Get
        Return m_ordered
      End Get
    End Property

    ''' <summary>
    '''   Gets a list of all the list's content items.
    ''' </summary>
    Public ReadOnly Property Items() As List(Of IGH_Content)
      Get
        Return m_items
      End Get
    End Property

    ''' <summary>
    '''   Converts this list to an HTML string.
    ''' </summary>
    ''' <returns>The list as an HTML string.</returns>
    Public Overrides Function ToString() As String

      Dim sb As New StringBuilder()

      If Ordered Then
        ' AppendLine after an explicit NewLine leaves a blank line after the opening tag, and the
        ' closing tag is followed by one as well.
        sb.AppendLine("<ol>" & Environment.NewLine)
      Else
        sb.AppendLine("<ul>" & Environment.NewLine)
      End If

      For Each ic As IGH_Content In m_items
        ' Each item is indented two spaces and put on its own line, with its HTML inserted
        ' unescaped.
        sb.AppendFormat("  <li>{0}</li>{1}", ic.ToString(), Environment.NewLine)
      Next

      If Ordered Then
        sb.AppendLine("</ol>" & Environment.NewLine)
      Else
        sb.AppendLine("</ul>" & Environment.NewLine)
      End If

      Return sb.ToString()
    End Function

  End Class
End Namespace
