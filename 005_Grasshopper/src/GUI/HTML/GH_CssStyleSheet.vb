' Collects CSS styles and external stylesheet links and renders them as HTML head markup: link
' elements followed by a single style block. AddStyle consults a lookup keyed by selector and
' skips any style already registered with identical content. A separate list keeps the insertion
' order used for output.
Imports System.Collections.ObjectModel

Namespace Grasshopper.GUI.HTML
  Public Class GH_CssStyleSheet

#Region "members"

    Private m_styles As List(Of GH_CssStyle)
    Private m_links As List(Of String)
    ''' <summary>
    ''' Maps each selector to the style registered for it. AddStyle adds to this lookup and to
    ''' m_styles together, which keeps the two in step.
    ''' </summary>
    Private m_lut As SortedDictionary(Of String, GH_CssStyle)

#End Region

#Region "constructors"

    Public Sub New()
      m_styles = New List(Of GH_CssStyle)
      m_links = New List(Of String)
      m_lut = New SortedDictionary(Of String, GH_CssStyle)
    End Sub

#End Region

#Region "properties"

    Public ReadOnly Property Styles As ReadOnlyCollection(Of GH_CssStyle)
      Get
        Return m_styles.AsReadOnly
      End Get
    End Property

    Public ReadOnly Property Links As ReadOnlyCollection(Of String)
      Get
        Return m_links.AsReadOnly
      End Get
    End Property

#End Region

#Region "methods"

    ''' <summary>
    ''' Returns True only when a style with this selector is registered and compares equal to it, so
    ''' a style with the same selector but different properties returns False.
    ''' </summary>
    Public Function IsStyleDefined(ByVal style As GH_CssStyle) As Boolean
      If (style Is Nothing) Then Throw New ArgumentNullException("style")

      If (m_lut.ContainsKey(style.Selector)) Then
        If (m_lut(style.Selector).CompareTo(style) = 0) Then Return True
        Return False
      End If

      Return False
    End Function

    Public Sub AddStyle(ByVal ParamArray styles() As GH_CssStyle)
      If (styles Is Nothing) Then Return

      For Each s As GH_CssStyle In styles
        If (Not Me.IsStyleDefined(s)) Then
          m_lut.Add(s.Selector, s)
          m_styles.Add(s)
        End If
      Next
    End Sub

    Public Function FormatCss(ByVal indent As Integer) As String
      Dim strIndent As String = String.Empty
      If (indent > 0) Then strIndent = New String(" ", indent * 2)

      Dim sb As Text.StringBuilder = New Text.StringBuilder

      'Links
      For Each l As String In Me.m_links
        sb.AppendLine(String.Format("{0}<link rel=""stylesheet"" type=""text/css"" href=""{1}"" />", strIndent, l))
      Next

      'Styles
      sb.AppendLine(String.Format("{0}<style type=""text/css"">", strIndent))
      For Each c As GH_CssStyle In m_styles
        ' Styles are indented two levels deeper than the style tag. Each style's text already ends
        ' with a line break, so Append is used rather than AppendLine.
        sb.Append(c.FormatCss(indent + 2))
      Next
      sb.AppendLine(String.Format("{0}</style>", strIndent))

      Return sb.ToString
    End Function

#End Region

  End Class
End Namespace
