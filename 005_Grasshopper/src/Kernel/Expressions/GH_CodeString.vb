Imports System
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Expressions
  ''' <summary>
  ''' Represents a string that contains code/non-code segments. For example the string 2 + "abc" + 4
  ''' could be composed of 3 segments. (2 +)("abc")(+ 4). Quoted parts are literal segments,
  ''' everything else is code.
  ''' </summary>
  Public Class GH_CodeString

    ''' <summary>A list of code segments that represent this string</summary>
    Protected m_Segments As List(Of GH_CodeStringSegment)

    ''' <summary>
    ''' The double quote is the only delimiter this parser knows, and a doubled quote is the only
    ''' escape.
    ''' </summary>
    Protected Const DoubleQuote As Char = ChrW(34)


    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_CodeString" /> class.
    ''' </summary>
    ''' <param name="input">String to parse into code segments.</param>
    Public Sub New(input As String)
      m_Segments = New List(Of GH_CodeStringSegment)()
      ParseNewString(input)
    End Sub

    ''' <summary>
    ''' Parse a new string into code segments. This removes any old code segments.
    ''' </summary>
    ''' <param name="input">Input string</param>
    Public Sub ParseNewString(input As String)
      ' A null input throws, while an empty string simply yields no segments.
      If (input Is Nothing) Then
        Throw New Exception("GH_CodeString cannot be constructed with a null-reference")
      End If

      ' Reparsing clears the list, so segments obtained earlier are no longer part of it.
      m_Segments.Clear()

      Dim bInString As Boolean = False
      Dim nOffset As Integer = 0
      Dim nCurrent As Integer = 0

      ' Segments are contiguous and cover every character. For example, 2 + "a""b" + 4 gives (2 +
      ' ), ("a""b") and ( + 4).
      While (nCurrent <= input.Length - 1)
        If input(nCurrent) = DoubleQuote Then
          ' Inside a literal, a doubled quote is skipped as a pair, so it never ends the literal.
          If bInString Then
            ' Currently inside a string.
            If nCurrent < input.Length - 1 AndAlso input(nCurrent + 1) = DoubleQuote Then
              ' Escaped quote found.
              nCurrent += 2
            Else
              ' Terminating quote found.
              ' Create string segment.
              m_Segments.Add(New GH_CodeStringSegment(input.Substring(nOffset, nCurrent - nOffset + 1), False))

              ' The literal segment keeps both its quotes, and the next segment starts right after
              ' the closing one.
              nOffset = nCurrent + 1
              nCurrent += 1
              bInString = False
            End If
          Else
            ' This is the beginning of a string segment.
            ' Create code segment.
            If (nCurrent <> nOffset) Then
              ' Code before an opening quote is added only when it is non-empty, so adjacent
              ' literals get no empty code segment between them.
              m_Segments.Add(New GH_CodeStringSegment(input.Substring(nOffset, nCurrent - nOffset), True))
            End If

            ' The opening quote becomes the first character of the literal segment.
            nOffset = nCurrent
            nCurrent += 1
            bInString = True
          End If
        Else
          nCurrent += 1
        End If
      End While

      ' The remainder becomes the last segment. An unterminated literal such as "ab at the end is
      ' kept as a non-code segment.
      If nCurrent <> nOffset Then
        m_Segments.Add(New GH_CodeStringSegment(input.Substring(nOffset), Not (bInString)))
      End If
    End Sub

    ''' <summary>
    ''' Gets a list of the string segments that compose this string.
    ''' </summary>
    Public ReadOnly Property Segments As List(Of GH_CodeStringSegment)
      Get
        Return m_Segments
      End Get
    End Property

    ''' <summary>
    ''' Gets this expression as a "flattened" string, that is, all the code
    ''' segments combined into a single stream.
    ''' </summary>
    ''' <returns></returns>
    Public Function Flatten() As String
      ' Literals are included with their quotes, so with no replacements this returns the parsed
      ' input unchanged.
      Dim result As String = String.Empty
      For Each Segment As GH_CodeStringSegment In m_Segments
        result &= Segment.String
      Next

      Return result
    End Function

    ''' <summary>
    ''' Replace a substring with another substring across all code segments.
    ''' </summary>
    ''' <param name="search">Sub-string to search for.</param>
    ''' <param name="replace">Sub-string to replace matches with.</param>
    ''' <param name="bIgnoreCase">True when search should be case insensitive.</param>
    ''' <param name="bOmitNonCode">True when non-code should be exluded from the operation.</param>
    Public Sub Replace(search As String, replace As String, Optional bIgnoreCase As Boolean = True, Optional bOmitNonCode As Boolean = True)
      For Each Segment As GH_CodeStringSegment In m_Segments
        ' By default literals are left untouched and only code segments are edited.
        If (Not (bOmitNonCode) OrElse Segment.IsCode) Then
          Segment.Replace(search, replace, bIgnoreCase)
        End If
      Next
    End Sub

    ''' <summary>
    ''' Replace a full token with another token across all code segments.
    ''' </summary>
    ''' <param name="search">Token to search for.</param>
    ''' <param name="replace">Token to replace matches with.</param>
    ''' <param name="bIgnoreCase">True when search should be case insensitive.</param>
    ''' <param name="bOmitNonCode">True when non-code should be exluded from the operation.</param>
    Public Sub ReplaceToken(search As String, replace As String, Optional bIgnoreCase As Boolean = True, Optional bOmitNonCode As Boolean = True)
      For Each Segment As GH_CodeStringSegment In m_Segments
        If (Not (bOmitNonCode) OrElse Segment.IsCode) Then
          Segment.ReplaceToken(search, replace, bIgnoreCase)
        End If
      Next
    End Sub
  End Class

  ''' <summary>
  ''' A code segment.
  ''' </summary>
  Public Class GH_CodeStringSegment

    Protected m_String As String
    Protected m_IsCode As Boolean


    ''' <summary>
    ''' Initializes a new instance of the <see cref="GH_CodeStringSegment" /> class.
    ''' </summary>
    ''' <param name="nString">String for this segment.</param>
    ''' <param name="bIsCode">True if this string segment is code defining, false if it is a constant string.</param>
    Public Sub New(nString As String, bIsCode As Boolean)
      m_String = nString
      m_IsCode = bIsCode
    End Sub

    ''' <summary>
    ''' Gets or sets the full string for this segment.
    ''' </summary>
    Public Property [String] As String
      Get
        Return m_String
      End Get
      Set(value As String)
        m_String = value
      End Set
    End Property

    ''' <summary>
    ''' Determines if the current string is emitting code or a literal.
    ''' </summary>
    Public Property IsCode As Boolean
      Get
        Return m_IsCode
      End Get
      Set(value As Boolean)
        m_IsCode = value
      End Set
    End Property

    ''' <summary>
    ''' Returns the interior of the string for a constant segment. Will throw an exception if used on non-string segments.
    ''' </summary>
    Public ReadOnly Property StringValue As String
      Get
        If (m_IsCode) Then
          Throw New Exception("Code segment cannot be cast to a String segment")
        End If

        ' Strips one quote from each end and collapses doubled quotes, so "a""b" yields a"b.
        Dim content As String = m_String

        If content Is Nothing Then
          Return String.Empty
        End If

        ' Content shorter than three characters is returned without the quotes it holds, so "" yields
        ' an empty string.
        If content.Length < 3 Then
          Return content.Trim(""""c)
        End If

        ' An unterminated literal has no closing quote, so only the opening one is removed.
        If content.StartsWith("""") Then
          content = content.Substring(1)
        End If

        If content.EndsWith("""") Then
          content = content.Substring(0, content.Length - 1)
        End If

        content = content.Replace("""""", """")

        Return content
      End Get
    End Property

    ''' <summary>
    ''' Replace a substring with another substring.
    ''' </summary>
    ''' <param name="search">Sub-string to search for.</param>
    ''' <param name="replace">Sub string to replace matches with.</param>
    ''' <param name="bIgnoreCase">True when search should be case insensitive.</param>
    Public Sub Replace(search As String, replace As String, Optional bIgnoreCase As Boolean = True)
      Dim nOffset As Integer = 0
      Dim nPosition As Integer = -1

      Do
        If bIgnoreCase Then
          ' Ordinal comparison keeps matching independent of the current culture.
          nPosition = m_String.IndexOf(search, nOffset, StringComparison.OrdinalIgnoreCase)
        Else
          nPosition = m_String.IndexOf(search, nOffset, StringComparison.Ordinal)
        End If

        If nPosition >= 0 Then
          ' Searching resumes after the inserted text, so a replacement containing the search text
          ' is not matched again. For example, replacing x with xx in x+x gives xx+xx in two
          ' passes.
          nOffset = nPosition + Len(replace)
          m_String = m_String.Substring(0, nPosition) & replace & m_String.Substring(nPosition + search.Length)
        End If
      Loop Until nPosition < 0
    End Sub

    ''' <summary>
    ''' Replace a full token with another token.
    ''' </summary>
    ''' <param name="token">Token to search for.</param>
    ''' <param name="replace">Token to replace matches with.</param>
    ''' <param name="bIgnoreCase">True when search should be case insensitive.</param>
    Public Sub ReplaceToken(token As String, replace As String, Optional bIgnoreCase As Boolean = True)
      Dim nOffset As Integer = 0
      Dim nPosition As Integer = -1
      Do
        If bIgnoreCase Then
          nPosition = m_String.IndexOf(token, nOffset, StringComparison.OrdinalIgnoreCase)
        Else
          nPosition = m_String.IndexOf(token, nOffset, StringComparison.Ordinal)
        End If

        If nPosition >= 0 Then
          ' Advance one character past the match start, so a match rejected as part of a longer
          ' name is stepped over.
          nOffset = nPosition + 1

          ' A match counts as a token only when neither neighbour is a letter or underscore.
          ' Digits do not count, so x is replaced in x2 but not in max or x_1.
          If nPosition > 0 Then
            If (IsAlpha(m_String(nPosition - 1))) Then
              Continue Do
            End If
          End If

          If nPosition + token.Length < m_String.Length Then
            If (IsAlpha(m_String(nPosition + token.Length))) Then
              Continue Do
            End If
          End If

          m_String = m_String.Substring(0, nPosition) & replace & m_String.Substring(nPosition + token.Length)
          nOffset = nPosition + Len(replace)
        End If
      Loop Until nPosition < 0
    End Sub

    ''' <summary>
    ''' Any character Char.IsLetter accepts counts as a word character, plus the underscore.
    ''' </summary>
    Protected Function IsAlpha(C As Char) As Boolean
      If C = "_"c Then Return True
      Return Char.IsLetter(C)
    End Function

    ''' <summary>
    ''' Output code segments as code: [stuff], or non-code segments as string: [stuff].
    ''' </summary>
    Public Overrides Function ToString() As String
      If (m_IsCode) Then
        If (m_String Is Nothing) Then
          Return "Empty code segment"
        Else
          Return String.Format("code: {0}", m_String)
        End If
      Else
        If (m_String Is Nothing) Then
          Return "Empty string segment"
        Else
          Return String.Format("string: {0}", m_String)
        End If
      End If
    End Function
  End Class
End Namespace
