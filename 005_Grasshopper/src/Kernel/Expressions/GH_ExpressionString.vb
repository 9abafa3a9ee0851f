' Holds expression text as a list of characters, with a parallel list that gives each character a
' GH_CharType. The types mark quote-started comments, double-quoted strings, delimiters, white
' space and line continuations. The constructor fills the characters and builds this
' classification once. Editing the characters later does not refresh it, so BuildLUT has to be
' called again to keep the two lists in step. The Char, Next and Prev indexers return a sentinel
' outside the text, so the classifier can look at neighbours without range checks.
Namespace Grasshopper.Kernel.Expressions
  Public Class GH_ExpressionString
    Inherits List(Of Char)
    Sub New(ByVal [in] As String)
      ' Null or empty input leaves both lists empty, and ToString then returns String.Empty.
      If Not String.IsNullOrEmpty([in]) Then
        MyBase.AddRange([in].ToCharArray())
        BuildLUT()
      End If
    End Sub
    Public Overrides Function ToString() As String
      If MyBase.Count = 0 Then Return String.Empty

      Return New String(MyBase.ToArray)
    End Function

    ''' <summary>
    ''' Holds one entry per character, at the same index as that character.
    ''' </summary>
    Protected m_t As New List(Of GH_CharType)

    ''' <summary>
    ''' Scans left to right in one of three states. Inside a quote comment it runs until CR or LF;
    ''' inside a double-quoted string it runs until a lone closing quote; otherwise it is in normal
    ''' text. Every branch adds one entry per character it consumes, so the lists stay aligned.
    ''' </summary>
    Public Sub BuildLUT()
      Me.m_t.Clear()
      Me.m_t.Capacity = MyBase.Count

      Dim textmode As Boolean = False
      Dim newlinemode As Boolean = False
      For i As Integer = 0 To MyBase.Count - 1
        Dim c As Char = Me.Char(i)
        If newlinemode Then
          ' Only the first CR or LF ends the comment and is marked comment_termination.
          If (c = linefeed) OrElse (c = [return]) Then
            newlinemode = False
            Me.m_t.Add(GH_CharType.comment_termination)
          Else
            Me.m_t.Add(GH_CharType.comment_content)
          End If
        ElseIf textmode Then
          If c = dquote Then
            ' A doubled quote inside a string is an escaped quote: both characters become
            ' string_content, so "a""b" stays one string.
            If Me.Next(i) = dquote Then
              Me.m_t.Add(GH_CharType.string_content)
              Me.m_t.Add(GH_CharType.string_content)
              ' Changing the loop variable inside a VB For loop moves the scan forward, so the
              ' second quote is not looked at again.
              i += 1
            Else
              textmode = False
              Me.m_t.Add(GH_CharType.string_termination)
            End If
          Else
            ' An unterminated string runs to the end, newlines included, as string_content.
            Me.m_t.Add(GH_CharType.string_content)
          End If
        Else
          If c = quote Then
            Me.m_t.Add(GH_CharType.comment_initiation)
            newlinemode = True
          ElseIf c = dquote Then
            Me.m_t.Add(GH_CharType.string_initiation)
            textmode = True
          ElseIf c = dot Then
            Me.m_t.Add(GH_CharType.delimiter_dot)
          ElseIf c = comma Then
            Me.m_t.Add(GH_CharType.delimiter_comma)
          ElseIf c = colon Then
            Me.m_t.Add(GH_CharType.delimiter_colon)
          ElseIf c = scolon Then
            Me.m_t.Add(GH_CharType.delimiter_semicolon)
          ElseIf (c = space) OrElse (c = tab) Then
            Me.m_t.Add(GH_CharType.white_space)
          ElseIf c = underbar Then
            ' An underscore is a continuation only when a space comes before it and it is either
            ' the last character or followed by CR or LF. For example, "x + _" at the end of a
            ' line qualifies, while the underscore in "my_var" stays a symbol.
            If Me.Prev(i) = space Then
              If (i = (MyBase.Count - 1)) OrElse (Me.Next(i) = linefeed) OrElse (Me.Next(i) = [return]) Then
                Me.m_t.Add(GH_CharType.term_continuation) : Continue For
              End If
            End If
            Me.m_t.Add(GH_CharType.symbol_content)
          Else
            ' Everything else is symbol_content, including CR and LF outside comments and strings.
            Me.m_t.Add(GH_CharType.symbol_content)
          End If
        End If
      Next
    End Sub

#Region " Indexers "
    ''' <summary>
    ''' Out-of-range indexes return the invalid sentinel instead of throwing.
    ''' </summary>
    Default Public ReadOnly Property [Char](ByVal index As Integer) As Char
      Get
        If index < 0 Then Return invalid
        If index >= MyBase.Count Then Return invalid
        Return MyBase.Item(index)
      End Get
    End Property
    Public ReadOnly Property [Next](ByVal index As Integer) As Char
      Get
        ' The last index, and any index past it, has no next character and gives the sentinel.
        If index >= (MyBase.Count - 1) Then Return invalid
        Return MyBase.Item(index + 1)
      End Get
    End Property
    Public ReadOnly Property [Prev](ByVal index As Integer) As Char
      Get
        If index <= 0 Then Return invalid
        Return MyBase.Item(index - 1)
      End Get
    End Property
#End Region

#Region " Functions "
    ''' <summary>
    ''' Unlike the indexers, this reads MyBase.Item directly, so index must be in range or the list
    ''' throws ArgumentOutOfRangeException.
    ''' </summary>
    Public Function IsWhiteSpace(ByVal index As Integer) As Boolean
      Return (MyBase.Item(index) = GH_ExpressionString.space) OrElse (MyBase.Item(index) = GH_ExpressionString.tab)
    End Function
#End Region


#Region " Variables "
    ''' <summary>
    ''' The sentinel returned by the indexers outside the text; it matches none of the characters
    ''' that BuildLUT tests for.
    ''' </summary>
    Protected Shared invalid As Char = "ﭏ"

    Protected Shared quote As Char = "'" '&H27 (39)
    Protected Shared dquote As Char = """" '&H22 (34)
    Protected Shared space As Char = " " '&H20 (32)

    Protected Shared dot As Char = "."
    Protected Shared comma As Char = ","
    Protected Shared colon As Char = ":"
    Protected Shared scolon As Char = ";"

    Protected Shared underbar As Char = "_"

    Protected Shared tab As Char = (vbTab)
    Protected Shared linefeed As Char = (vbLf)
    Protected Shared [return] As Char = (vbCr)

    Protected Shared paren_open As Char = "(" '&H28 (40)
    Protected Shared paren_close As Char = ")"

    Protected Shared bracket_open As Char = "{" '&H7B (123)
    Protected Shared bracket_closed As Char = "}" '&H7D (125)

#End Region



  End Class
End Namespace
