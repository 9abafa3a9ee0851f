' Models one CSS rule made of a selector, an ordered list of properties with unique names, and
' free comments, and renders it as indented CSS text. Callers can only read the properties and
' comments, so every addition goes through AddProperty or AddComment. FormatCss writes the
' comments first and then the rule. It uses a one-line form for a single property and a braced
' block for several. CompareTo orders styles by selector, then by property count, then property by
' property. The stylesheet uses this ordering to recognise an identical style that is already
' registered.
Imports System.Collections.ObjectModel

Namespace Grasshopper.GUI.HTML
  Public Class GH_CssStyle
    Implements IComparable(Of GH_CssStyle)

#Region "members"

    ''' <summary>
    ''' Stays Nothing until a non-empty selector is given, and the checks below treat Nothing and
    ''' empty the same way.
    ''' </summary>
    Private m_selector As String
    ''' <summary>
    ''' Kept in insertion order, and that order matters both to the text FormatCss produces and to
    ''' the result of CompareTo.
    ''' </summary>
    Private m_properties As List(Of GH_CssProperty)
    Private m_comments As List(Of String)

#End Region

#Region "constructors"

    Public Sub New()
      m_properties = New List(Of GH_CssProperty)
      m_comments = New List(Of String)
    End Sub
    Public Sub New(ByVal selector As String)
      Me.New(selector, New GH_CssProperty() {})
    End Sub
    Public Sub New(ByVal selector As String, ByVal property_ As GH_CssProperty)
      Me.New(selector, New GH_CssProperty() {property_})
    End Sub
    ''' <summary>
    ''' A Nothing or empty selector leaves the selector as Nothing, and Nothing entries in
    ''' properties are skipped. Unlike AddProperty, this path does not reject repeated property
    ''' names.
    ''' </summary>
    Public Sub New(ByVal selector As String, ByVal properties As IEnumerable(Of GH_CssProperty))
      m_properties = New List(Of GH_CssProperty)
      m_comments = New List(Of String)

      If (Not String.IsNullOrEmpty(selector)) Then m_selector = selector
      If (properties IsNot Nothing) Then
        For Each p As GH_CssProperty In properties
          If (p IsNot Nothing) Then m_properties.Add(p)
        Next
      End If
    End Sub

#End Region

#Region "properties"

    Public Property Selector As String
      Get
        Return m_selector
      End Get
      Set(ByVal value As String)
        m_selector = value
      End Set
    End Property

    Public ReadOnly Property Properties As ReadOnlyCollection(Of GH_CssProperty)
      Get
        Return m_properties.AsReadOnly
      End Get
    End Property

    Public ReadOnly Property Comments As ReadOnlyCollection(Of String)
      Get
        Return m_comments.AsReadOnly
      End Get
    End Property

    ''' <summary>
    ''' A comma marks a grouped selector such as "h1, h2", and a grouped selector is never reported
    ''' as a class or id selector.
    ''' </summary>
    Public ReadOnly Property IsPluralSelector As Boolean
      Get
        If (String.IsNullOrEmpty(m_selector)) Then Return False
        Return m_selector.Contains(",")
      End Get
    End Property
    Public ReadOnly Property IsClassSelector As Boolean
      Get
        If (String.IsNullOrEmpty(m_selector)) Then Return False
        If (IsPluralSelector) Then Return False

        ' Only the first character is tested, so ".note" returns True but "p.note" returns False.
        Return Selector.StartsWith(".")
      End Get
    End Property
    Public ReadOnly Property IsIdSelector As Boolean
      Get
        If (String.IsNullOrEmpty(m_selector)) Then Return False
        If (IsPluralSelector) Then Return False

        Return Selector.StartsWith("#")
      End Get
    End Property

#End Region

#Region "methods"

    ''' <summary>
    ''' Names are matched ordinally: if "color" is already present, a second "color" is silently
    ''' ignored and the first value wins, while "Color" is added as a separate entry.
    ''' </summary>
    Public Sub AddProperty(ByVal property_ As GH_CssProperty)
      If (property_ Is Nothing) Then Throw New ArgumentNullException("property")

      For Each p As GH_CssProperty In m_properties
        If (p.Name.Equals(property_.Name, StringComparison.Ordinal)) Then Return
      Next
      m_properties.Add(property_)
    End Sub
    Public Sub AddProperty(ByVal name As String, ByVal value As String)
      Call Me.AddProperty(New GH_CssProperty(name, value))
    End Sub
    Public Sub AddComment(ByVal comment As String)
      ' Nothing and empty comments are both rejected, so every stored comment renders as a
      ' non-empty CSS comment.
      If (String.IsNullOrEmpty(comment)) Then Throw New ArgumentNullException("comment must be a valid string")
      m_comments.Add(comment)
    End Sub

    ''' <summary>
    ''' Each indent level is two spaces, and zero or a negative indent gives none. The returned text
    ''' always ends with a line break.
    ''' </summary>
    Public Function FormatCss(ByVal indent As Integer) As String
      Dim strIndent As String = String.Empty
      If (indent > 0) Then strIndent = New String(" ", indent * 2)

      Dim sb As Text.StringBuilder = New Text.StringBuilder
      For Each c As String In Me.m_comments
        sb.AppendLine(String.Format("{0}/*{1}*/", strIndent, c))
      Next

      ' Without a selector the comments are still written, followed by a CSS comment in place of
      ' the rule, so the output stays valid CSS.
      If (String.IsNullOrEmpty(Me.Selector)) Then
        sb.AppendLine(String.Format("{0}/*Invalid css style (invalid selector)*/", strIndent))
        Return sb.ToString
      End If

      Select Case Me.m_properties.Count
        Case 0 'Empty style
          sb.AppendLine(String.Format("{0}/*Invalid css style (no properties were defined)*/", strIndent))

        Case 1 'Simple style
          ' With indent 1, selector "p" and one property, this writes two spaces, then "p { ",
          ' then the property formatted at indent 0, then " }".
          sb.AppendLine(String.Format("{0}{1} {{ {2} }}", strIndent, Me.Selector, Me.m_properties(0).FormatCss(0)))

        Case Else 'Complex style
          sb.AppendLine(String.Format("{0}{1} {{", strIndent, Me.Selector))
          For Each p As GH_CssProperty In Me.m_properties
            ' Properties are formatted one level deeper than the selector so they sit inside the
            ' braces.
            sb.AppendLine(String.Format("{0}", p.FormatCss(indent + 1)))
          Next
          sb.AppendLine(String.Format("{0}}}", strIndent))
      End Select

      Return sb.ToString
    End Function

#End Region

#Region "IComparable"

    ''' <summary>
    ''' Nothing sorts before any style. Only the same selector with the same properties in the same
    ''' order returns 0; the same properties in another order do not.
    ''' </summary>
    Public Function CompareTo(ByVal other As GH_CssStyle) As Integer Implements IComparable(Of GH_CssStyle).CompareTo
      If (other Is Nothing) Then Return 1

      ' Culture-sensitive string comparison, in which a Nothing selector sorts before any non-null
      ' one.
      Dim rc As Integer = String.Compare(m_selector, other.m_selector)
      If (rc <> 0) Then Return rc

      ' A shorter property list sorts first whatever its content, so a style with 1 property
      ' precedes one with 3.
      If (m_properties.Count < other.m_properties.Count) Then Return -1
      If (m_properties.Count > other.m_properties.Count) Then Return 1
      For i As Integer = 0 To m_properties.Count - 1
        rc = m_properties(i).CompareTo(other.m_properties(i))
        If (rc <> 0) Then Return rc
      Next

      Return 0
    End Function

#End Region

  End Class
End Namespace
