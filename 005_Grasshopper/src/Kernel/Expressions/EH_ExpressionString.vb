' Holds expression text as a list of characters and builds a parallel table that gives each
' character an EH_CharType. BuildLUT scans the text once and tracks two modes: a double-quoted
' string, and a run that starts at a single quote and lasts until the next line break.
' Out-of-range indexes return a sentinel character instead of throwing, so the Next and Prev
' lookups and the classifier can look past either end without bounds checks. The list methods are
' not overridden, so the table does not follow later edits to the list; BuildLUT has to be called
' again after any change.
Imports System
Imports System.Collections.Generic
Imports System.Linq

Namespace Grasshopper.Kernel.Expressions
  Public Class EH_ExpressionString
    Inherits List(Of Char)

#Region "Lut and Charlist"
    ''' <summary>
    ''' After BuildLUT this table holds exactly one entry per character, including both halves of a
    ''' doubled quote.
    ''' </summary>
    Protected m_t As New List(Of EH_CharType)
    ''' <summary>
    ''' Sentinel returned for any out-of-range index; it never equals one of the named characters,
    ''' so comparisons against them fail at the ends.
    ''' </summary>
    Protected Shared invalid As Char = "ﭏ"
    Protected Shared quote As Char = "'"
    Protected Shared dquote As Char = """"
    Protected Shared space As Char = " "
    Protected Shared dot As Char = "."
    Protected Shared comma As Char = ","
    Protected Shared colon As Char = ":"
    Protected Shared scolon As Char = ";"
    Protected Shared underbar As Char = "_"
    Protected Shared tab As Char = Convert.ToChar(vbTab)
    Protected Shared linefeed As Char = Convert.ToChar(10)
    Protected Shared [return] As Char = Convert.ToChar(13)
    Protected Shared paren_open As Char = "("
    Protected Shared paren_close As Char = ")"
    Protected Shared bracket_open As Char = "{"
    Protected Shared bracket_closed As Char = "}"
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Null or empty input leaves both the character list and the type table empty.
    ''' </summary>
    Public Sub New(ByVal [in] As String)
      If String.IsNullOrEmpty([in]) Then
        Return
      End If
      AddRange([in].ToCharArray)

      Me.BuildLUT()
    End Sub
#End Region

    Public Overrides Function ToString() As String
      If Me.Count = 0 Then
        Return String.Empty
      End If

      Return New String(Me.ToArray)
    End Function

#Region "Methods"
    Public Sub BuildLUT()
      Me.m_t.Clear()
      Me.m_t.Capacity = Me.Count
      Dim instring As Boolean = False
      Dim inQuote As Boolean = False
      For i As Int32 = 0 To Me.Count - 1
        Dim _c As Char = Me(i)

        ' In single-quote mode, each character up to a carriage return or line feed becomes
        ' ControlChar. The line break itself becomes LineEnd and ends the mode. For example, a,
        ' space, quote, x, LF is typed undefined, whitespace, QuoteStart, ControlChar, LineEnd.
        If inQuote Then
          If _c = [return] OrElse _c = linefeed Then
            inQuote = False
            m_t.Add(EH_CharType.LineEnd)
          Else
            m_t.Add(EH_CharType.ControlChar)
          End If


          Continue For
        End If

        If instring Then
          If _c = dquote Then
            ' A doubled double quote inside a string counts as an escape: both characters become
            ' Quote, and i is advanced so the second one is not read again. A lone double quote
            ' becomes StringEnd.
            If Me.Next(i) = dquote Then
              m_t.Add(EH_CharType.Quote)
              m_t.Add(EH_CharType.Quote)
              i += 1
            Else
              m_t.Add(EH_CharType.StringEnd)
            End If
          Else
            m_t.Add(EH_CharType.Quote)
          End If
          Continue For
        End If

        If _c = quote Then
          m_t.Add(EH_CharType.QuoteStart)
          inQuote = True
        ElseIf _c = dquote Then
          m_t.Add(EH_CharType.StringStart)
          instring = True
        ElseIf _c = dot Then
          m_t.Add(EH_CharType.Dot)
        ElseIf _c = comma Then
          m_t.Add(EH_CharType.Comma)
        ElseIf _c = colon Then
          m_t.Add(EH_CharType.Colon)
        ElseIf _c = scolon Then
          m_t.Add(EH_CharType.SemiColon)
        ElseIf _c = space OrElse _c = tab Then
          m_t.Add(EH_CharType.whitespace)
        ElseIf _c = underbar AndAlso Me.Prev(i) = space AndAlso _
            (i = Me.Count - 1 OrElse Me.Next(i) = linefeed OrElse _
            Me.Next(i) = [return]) Then
          ' An underscore counts as a continuation only when a space precedes it and a line break
          ' or the end of text follows it. Anywhere else it is undefined.
          m_t.Add(EH_CharType.continuation)
        Else
          m_t.Add(EH_CharType.undefined)
        End If
      Next
    End Sub
#End Region

    ''' <summary>
    ''' This shadows the List indexer, so Me(i) inside this class goes through the range checks too.
    ''' </summary>
    Default Public Shadows ReadOnly Property [Char](ByVal index As Integer) As Char
      Get
        If index < 0 Then
          Return invalid
        End If
        If index >= Me.Count Then
          Return invalid
        End If

        Return MyBase.Item(index)
      End Get
    End Property

    Public ReadOnly Property [Next](ByVal index As Integer) As Char
      Get
        ' With Count = 3, Next(2) hits this check and returns the sentinel. Negative indexes pass
        ' through to the indexer, which returns the sentinel for them too.
        If index >= Me.Count - 1 Then
          Return invalid
        Else
          Return Me(index + 1)
        End If
      End Get
    End Property

    Public ReadOnly Property Prev(ByVal index As Integer) As Char
      Get
        If index <= 0 Then
          Return invalid
        Else
          Return Me(index - 1)
        End If
      End Get
    End Property

    ''' <summary>
    ''' An out-of-range index reads the sentinel and so returns False.
    ''' </summary>
    Public Function IsWhiteSpace(ByVal index As Integer) As [Boolean]
      If Me(index) <> space AndAlso Me(index) <> tab Then
        Return False
      End If
      Return True
    End Function

    ''' <summary>
    ''' Counts double quotes from the start up to and including index, and an odd count means
    ''' inside. The opening quote itself therefore reports True. A doubled quote toggles the state
    ''' twice, and the type table is not consulted.
    ''' </summary>
    Public Function IsInString(ByVal index As Integer) As [Boolean]
      Dim qcount As Integer = 0, c As Char, instring As Boolean = False
      For i As Integer = 0 To index
        If Me(i) = dquote Then
          instring = Not instring
        End If
      Next

      Return instring
    End Function

  End Class

End Namespace
