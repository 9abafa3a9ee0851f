' Parses, stores, prints and evaluates patterns over data tree paths, where each pattern element
' tests one integer index of a GH_Path. GH_PatternElement holds one test (any digit, wildcard,
' number, range or group, optionally inverted) and answers Match for a single index. GH_Pattern
' turns text such as "{0;*;(1,3)}" into elements through ReplaceRangeChars and the Parse helpers.
' AppendElement then groups those elements into segments: each wildcard sits alone, and
' consecutive fixed elements share one segment. Matching a path recurses over these segments,
' anchoring a leading fixed segment at index 0 and a trailing one at the path end, while each
' wildcard spans zero or more indices.
Imports System
Imports System.Diagnostics
Imports System.ComponentModel
Imports System.Collections.Generic

Namespace Grasshopper.Kernel.Data
  ''' <summary>
  ''' GH_PatternElement objects
  ''' </summary>
  <DebuggerDisplay("{DebuggerDisplay}")> _
  Public NotInheritable Class GH_PatternElement
    ''' <summary>
    ''' Flips the outcome of Number, Range and Group tests; Match and ToString ignore it for the
    ''' other types.
    ''' </summary>
    Private m_invert As Boolean = False
    Private m_type As GH_PatternType = GH_PatternType.None
    ''' <summary>
    ''' Operands of the test: one value for Number, lower then upper bound for Range, and any number
    ''' of values for Group.
    ''' </summary>
    Private m_tags As New List(Of Integer)

#Region "STATIC PATTERNELEMENT FACTORY DEFINITIONS"
    ''' <summary>
    ''' Starts as type None with no tags, so Match returns False until a Set method or factory
    ''' assigns a type.
    ''' </summary>
    Friend Sub New()
    End Sub
    Public Shared Function WildCardElement() As GH_PatternElement
      Dim rc As New GH_PatternElement
      rc.SetWildCard()

      Return rc
    End Function
    Public Shared Function AnyDigitElement() As GH_PatternElement
      Dim rc As New GH_PatternElement
      rc.SetAnyDigit()

      Return rc
    End Function
    Public Shared Function NumberElement(ByVal number As Integer, ByVal invert As Boolean) As GH_PatternElement
      Dim rc As New GH_PatternElement
      rc.SetNumber(number)
      rc.Invert = invert

      Return rc
    End Function
    ''' <summary>
    ''' Bounds may be given in either order, because SetRange stores the smaller one first.
    ''' </summary>
    Public Shared Function RangeElement(ByVal lower As Integer, ByVal upper As Integer, ByVal invert As Boolean) As GH_PatternElement
      Dim rc As New GH_PatternElement
      rc.SetRange(lower, upper)
      rc.Invert = invert

      Return rc
    End Function
    Public Shared Function GroupElement(ByVal numbers As IEnumerable(Of Integer), ByVal invert As Boolean) As GH_PatternElement
      Dim rc As New GH_PatternElement
      rc.SetGroup(numbers)
      rc.Invert = invert

      Return rc
    End Function
#End Region

#Region "ELEMENT FLAG DEFINITIONS"
    ''' <summary>
    ''' The Set methods append to m_tags without emptying it, so an element must be cleared before
    ''' it is reassigned, or old values would stay at m_tags(0).
    ''' </summary>
    Friend Sub Clear()
      m_invert = False
      m_type = GH_PatternType.None
      m_tags.Clear()
    End Sub
    Friend Sub SetAnyDigit()
      m_type = GH_PatternType.AnyDigit
    End Sub
    Friend Sub SetWildCard()
      m_type = GH_PatternType.WildCard
    End Sub
    Friend Sub SetNumber(ByVal number As Integer)
      m_type = GH_PatternType.Number
      m_tags.Add(number)
    End Sub
    ''' <summary>
    ''' Example: SetRange(5, 2) stores tags {2, 5}, so Match and ToString can always treat m_tags(0)
    ''' as the lower bound.
    ''' </summary>
    Friend Sub SetRange(ByVal lower As Integer, ByVal upper As Integer)
      m_type = GH_PatternType.Range
      m_tags.Add(Math.Min(lower, upper))
      m_tags.Add(Math.Max(lower, upper))
    End Sub
    Friend Sub SetGroup(ByVal numbers As IEnumerable(Of Integer))
      m_type = GH_PatternType.Group
      For Each T As Integer In numbers
        m_tags.Add(T)
      Next
    End Sub

    Public Property Invert() As Boolean
      Get
        Return m_invert
      End Get
      Set(ByVal value As Boolean)
        m_invert = value
      End Set
    End Property
    Public ReadOnly Property Type() As GH_PatternType
      Get
        Return m_type
      End Get
    End Property
    ''' <summary>
    ''' Returns the element's own list, so changes made by a caller alter what Match tests.
    ''' </summary>
    Public ReadOnly Property Tags() As List(Of Integer)
      Get
        Return m_tags
      End Get
    End Property

#End Region

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Friend ReadOnly Property DebuggerDisplay() As String
      Get
        Return ToString()
      End Get
    End Property

    ''' <summary>
    ''' Writes the element in the notation FromString reads, for example "!3" for an inverted
    ''' number, "[2-5]" for a range and "[!1|4|7]" for an inverted group.
    ''' </summary>
    Public Overrides Function ToString() As String
      Select Case m_type
        Case GH_PatternType.None
          Return "<none>"
        Case GH_PatternType.AnyDigit
          Return "?"
        Case GH_PatternType.WildCard
          Return "*"

        Case GH_PatternType.Number
          If (m_invert) Then
            Return String.Format("!{0}", m_tags(0))
          Else
            Return String.Format("{0}", m_tags(0))
          End If

        Case GH_PatternType.Range
          If (m_invert) Then
            Return String.Format("[!{0}-{1}]", m_tags(0), m_tags(1))
          Else
            Return String.Format("[{0}-{1}]", m_tags(0), m_tags(1))
          End If

        Case GH_PatternType.Group
          Dim str As String = String.Empty
          For i As Integer = 0 To m_tags.Count - 1
            If (i = 0) Then
              str = m_tags(i).ToString
            Else
              str = str & "|" & m_tags(i).ToString
            End If
          Next

          If (m_invert) Then
            Return String.Format("[!{0}]", str)
          Else
            Return String.Format("[{0}]", str)
          End If

        Case Else
          Return "<invalid>"
      End Select
    End Function

    ''' <summary>
    ''' Tests a single path index. AnyDigit and WildCard accept every index, and None accepts none.
    ''' </summary>
    Public Function Match(ByVal index As Integer) As Boolean
      Dim rc As Boolean

      Select Case m_type
        Case GH_PatternType.None
          Return False

        Case GH_PatternType.AnyDigit
          Return True

        Case GH_PatternType.WildCard
          Return True

        Case GH_PatternType.Number
          If (m_invert) Then
            Return (m_tags(0) <> index)
          Else
            Return (m_tags(0) = index)
          End If

        ' Bounds are inclusive: [2-5] accepts 2 and 5 but rejects 6, while [!2-5] accepts 6 and
        ' rejects 5.
        Case GH_PatternType.Range
          If (m_invert) Then
            If (m_tags(0) <= index AndAlso m_tags(1) >= index) Then Return False
            Return True
          Else
            If (m_tags(0) > index OrElse m_tags(1) < index) Then Return False
            Return True
          End If


        ' Returns on the first tag equal to the index, so duplicate tags do not change the result.
        Case GH_PatternType.Group
          For i As Integer = 0 To m_tags.Count - 1
            If m_tags(i) = index Then
              If (m_invert) Then
                Return False
              Else
                Return True
              End If
            End If
          Next
          If (m_invert) Then
            Return True
          Else
            Return False
          End If

        Case Else

      End Select

      Return rc
    End Function
  End Class
  ''' <summary>
  ''' Represents a data.tree pattern. Each layer in a Pattern object is represented as a List of PatternElements. 
  ''' </summary>
  <DebuggerDisplay("{ToString()}")> _
  Public NotInheritable Class GH_Pattern
    ''' <summary>
    ''' Each inner list is one segment and is never empty. A wildcard segment holds exactly one
    ''' wildcard; any other segment holds a run of consecutive fixed elements. Nothing means a null
    ''' pattern, which matches no path.
    ''' </summary>
    Private m_elements As List(Of List(Of GH_PatternElement))

#Region "CONSTRUCTOR"
    Public Sub New()
      m_elements = New List(Of List(Of GH_PatternElement))
    End Sub
#End Region

#Region "SERIALISATION"
    ''' <summary>
    ''' Flattens the segments into one ";"-separated list, so segment boundaries are not written
    ''' out; AppendElement rebuilds them when the text is read back.
    ''' </summary>
    Public Overrides Function ToString() As String
      If (m_elements Is Nothing) Then Return "null pattern"
      If (m_elements.Count = 0) Then Return "empty pattern"

      Dim str As String = Nothing
      For i As Integer = 0 To m_elements.Count - 1
        For j As Integer = 0 To m_elements(i).Count - 1
          If (str Is Nothing) Then
            str = m_elements(i)(j).ToString
          Else
            str = str & ";" & m_elements(i)(j).ToString
          End If
        Next
      Next
      Return str
    End Function
    ''' <summary>
    ''' Returns True when the text was understood and False with a reason in msg otherwise. Null,
    ''' empty and "null pattern" all give a null pattern, while "empty pattern" gives an empty list.
    ''' Both forms later fail every Match.
    ''' </summary>
    Public Function FromString(ByVal s_pat As String, Optional ByRef msg As String = Nothing) As Boolean
      If (s_pat Is Nothing) OrElse (s_pat.Length = 0) Then
        m_elements = Nothing
        Return True
      End If
      If (s_pat.Equals("null pattern", StringComparison.OrdinalIgnoreCase)) Then
        m_elements = Nothing
        Return True
      End If
      If (s_pat.Equals("empty pattern", StringComparison.OrdinalIgnoreCase)) Then
        m_elements = New List(Of List(Of GH_PatternElement))
        Return True
      End If

      'In case we run into trouble...
      m_elements = New List(Of List(Of GH_PatternElement))

      ' Any exception thrown during parsing is turned into a False result instead of escaping to
      ' the caller.
      Try
        ' After normalisation, ';' separates top-level elements and '|' separates values inside
        ' square brackets.
        s_pat = ReplaceRangeChars(s_pat)

        Dim s_pat_elements() As String = s_pat.Split(";"c)
        If (s_pat_elements Is Nothing) Then Return False

        For i As Integer = 0 To s_pat_elements.Length - 1
          ' Adjacent or trailing separators, as in "0;;1" or "0;", produce an empty segment and
          ' fail the whole parse.
          If (String.IsNullOrEmpty(s_pat_elements(i))) Then
            msg = "Empty segment at index " & i
            Return False
          End If

          Select Case s_pat_elements(i).ToUpperInvariant
            ' "none" in any letter case is accepted but adds no element.
            Case "<NONE>"

            Case "NONE"

            Case "?"
              Me.AppendElement(GH_PatternElement.AnyDigitElement)

            Case "*"
              Me.AppendElement(GH_PatternElement.WildCardElement)

            Case Else
              ' A '!' anywhere in the segment inverts the element, and every '!' is removed before
              ' the value is parsed.
              Dim b_invert As Boolean = s_pat_elements(i).Contains("!")
              If (b_invert) Then
                s_pat_elements(i) = s_pat_elements(i).Replace("!", String.Empty)
              End If

              ' Every '[' and ']' is stripped, so the bracketed forms are told apart only by the
              ' separators left inside them.
              Dim b_range_or_group As Boolean = s_pat_elements(i).Contains("[")
              If (b_range_or_group) Then
                s_pat_elements(i) = s_pat_elements(i).Replace("[", String.Empty)
                s_pat_elements(i) = s_pat_elements(i).Replace("]", String.Empty)
              End If

              ' '-' is checked before '|'. A bracketed segment containing neither, such as "[3]"
              ' or "[<5]", is read as a single number or inequality.
              If (b_range_or_group) Then
                'Range?
                If (s_pat_elements(i).Contains("-")) Then
                  Dim p_range As GH_PatternElement = Me.ParseRange(s_pat_elements(i), b_invert, msg)
                  If (p_range Is Nothing) Then
                    ' This message replaces the more specific one ParseRange wrote into msg.
                    msg = "Invalid range notation encountered: " & s_pat_elements(i)
                    Return False
                  End If

                  Me.AppendElement(p_range)

                  'Group?
                ElseIf (s_pat_elements(i).Contains("|")) Then
                  Dim p_group As GH_PatternElement = Me.ParseGroup(s_pat_elements(i), b_invert, msg)
                  If (p_group Is Nothing) Then
                    msg = "Invalid group notation encountered: " & s_pat_elements(i)
                    Return False
                  End If

                  Me.AppendElement(p_group)

                Else
                  Dim p_number As GH_PatternElement = Me.ParseNumber(s_pat_elements(i), b_invert, msg)
                  If (p_number Is Nothing) Then
                    msg = "Invalid Range or Group found: " & s_pat_elements(i)
                    Return False
                  End If

                  Me.AppendElement(p_number)

                End If
              Else
                ' Without brackets a segment must be a plain number or an inequality, so "1-3"
                ' fails here and only "[1-3]" is read as a range.
                Dim p_number As GH_PatternElement = Me.ParseNumber(s_pat_elements(i), b_invert, msg)
                If (p_number Is Nothing) Then
                  msg = "Invalid numeric element found: " & s_pat_elements(i)
                  Return False
                End If

                Me.AppendElement(p_number)
              End If

          End Select

        Next
        Return True

      Catch ex As Exception
        ' The list is emptied so that a failed parse leaves no elements from the text.
        m_elements.Clear()
        msg = "Unhandled formatting error encountered in: " & s_pat
        Return False
      End Try
    End Function
    ''' <summary>
    ''' Turns a number into a Number element, or an inequality into a Range element that is open on
    ''' one side. The result is Nothing, with a message, when the remainder is not an integer.
    ''' </summary>
    Private Function ParseNumber(ByVal seg As String, ByVal b_invert As Boolean, ByRef msg As String) As GH_PatternElement
      Dim i As Integer = -1
      Dim ineq As Integer = 0
      ' The two-character operators are tested first; otherwise "<=5" would be handled as "<" and
      ' leave "=5", which does not parse.
      If (seg.Contains("<=")) Then
        ineq = 3
        seg = seg.Replace("<=", String.Empty)
      ElseIf (seg.Contains(">=")) Then
        ineq = 4
        seg = seg.Replace(">=", String.Empty)
      ElseIf (seg.Contains("<")) Then
        ineq = 1
        seg = seg.Replace("<", String.Empty)
      ElseIf (seg.Contains(">")) Then
        ineq = 2
        seg = seg.Replace(">", String.Empty)

      End If

      If (Integer.TryParse(seg, i)) Then
        Select Case ineq
          Case 1 '<
            ' Example: "<5" becomes the range MinValue to 4, and "!<5" inverts it so that it
            ' accepts 5 and above.
            Return GH_PatternElement.RangeElement(Integer.MinValue, i - 1, b_invert)
          Case 2 '>
            Return GH_PatternElement.RangeElement(i + 1, Integer.MaxValue, b_invert)
          Case 3 '<=
            Return GH_PatternElement.RangeElement(Integer.MinValue, i, b_invert)
          Case 4 '>=
            Return GH_PatternElement.RangeElement(i, Integer.MaxValue, b_invert)
          Case Else
            Return GH_PatternElement.NumberElement(i, b_invert)
        End Select
      Else
        msg = "Invalid digit: " & seg
        Return Nothing
      End If
    End Function
    Private Function ParseRange(ByVal seg As String, ByVal b_invert As Boolean, ByRef msg As String) As GH_PatternElement
      ' The first '-' after the first character separates the bounds, so either bound may be
      ' negative. The lower bound is never empty; a missing '-' or an empty upper bound is
      ' refused. The MIN and MAX keywords stand for the integer limits.
      Dim cut As Integer = seg.IndexOf("-"c, 1)
      ' Example: "-5--2" is cut at index 2 into "-5" and "-2", while "MIN-10" gives the range
      ' Integer.MinValue to 10.
      If (cut < 0) OrElse (cut = seg.Length - 1) Then
        msg = "A Range must be defined by two integers: [A-B]"
        Return Nothing
      End If
      Dim bounds() As String = New String() {seg.Substring(0, cut), seg.Substring(cut + 1)}

      Dim i_lower As Integer = -1
      Select Case bounds(0).ToUpperInvariant
        Case "MIN", "MINIMUM", "MINVALUE"
          i_lower = Integer.MinValue
        Case "MAX", "MAXIMUM", "MAXVALUE"
          i_lower = Integer.MaxValue
        Case Else
          If (Not Integer.TryParse(bounds(0), i_lower)) Then
            msg = "Invalid fragment encountered in Range: " & bounds(0)
            Return Nothing
          End If
      End Select

      Dim i_upper As Integer = -1
      Select Case bounds(1).ToUpperInvariant
        Case "MIN", "MINIMUM", "MINVALUE"
          i_upper = Integer.MinValue
        Case "MAX", "MAXIMUM", "MAXVALUE"
          i_upper = Integer.MaxValue
        Case Else
          If (Not Integer.TryParse(bounds(1), i_upper)) Then
            msg = "Invalid fragment encountered in Range: " & bounds(1)
            Return Nothing
          End If
      End Select

      ' A reversed range such as "5-2" is accepted and stored as 2 to 5.
      Return GH_PatternElement.RangeElement(i_lower, i_upper, b_invert)
    End Function
    ''' <summary>
    ''' Every member must parse as an integer, including the empty member that two adjacent
    ''' separators produce; otherwise the whole group is refused.
    ''' </summary>
    Private Function ParseGroup(ByVal seg As String, ByVal b_invert As Boolean, ByRef msg As String) As GH_PatternElement
      Dim members() As String = seg.Split("|"c)
      Dim lst As New List(Of Integer)
      For i As Integer = 0 To members.Length - 1
        Dim j As Integer = -1
        If (Integer.TryParse(members(i), j)) Then
          lst.Add(j)
        Else
          msg = "Invalid member in group encountered: " & members(i)
          Return Nothing
        End If
      Next

      Return GH_PatternElement.GroupElement(lst, b_invert)
    End Function
    ''' <summary>
    ''' Example: "{0,(1,3),*}" loses its braces and becomes "0;[1|3];*". Outside brackets ',' and
    ''' ':' become ';' and '(' opens a bracket; inside brackets ',', ';', ':' and spaces become '|'
    ''' and ')' closes the bracket.
    ''' </summary>
    Private Function ReplaceRangeChars(ByVal s_pat As String) As String
      'Resolve null/wildcard
      If (s_pat Is Nothing) Then Return "*"
      If (s_pat.Length = 0) Then Return "*"

      'Strip braces
      If (s_pat.StartsWith("{")) AndAlso (s_pat.EndsWith("}")) Then
        ' Braces are removed only when they enclose the whole text.
        s_pat = s_pat.Substring(1, s_pat.Length - 2)
      End If

      Dim chars() As Char = s_pat.ToCharArray

      Dim inBrackets As Boolean = False
      For i As Integer = 0 To chars.Length - 1
        ' The bracket state lets ';' inside a group act as a value separator instead of splitting
        ' the pattern.
        If (inBrackets) Then
          If (chars(i) = ","c) OrElse _
             (chars(i) = ";"c) OrElse _
             (chars(i) = ":"c) OrElse _
             (chars(i) = " "c) Then
            chars(i) = "|"c
          ElseIf (chars(i) = ")"c) Then
            chars(i) = "]"c
          End If

          If (chars(i) = "]"c) Then
            inBrackets = False
          End If
        Else
          If (chars(i) = ","c) _
          OrElse (chars(i) = ":"c) Then
            chars(i) = ";"c
          ElseIf (chars(i) = "("c) Then
            chars(i) = "["c
          End If

          If (chars(i) = "["c) Then
            inBrackets = True
          End If
        End If
      Next

      Return New String(chars)
    End Function
#End Region

#Region "BUILDER"
    Public Sub AppendElements(ByVal element_list As IEnumerable(Of GH_PatternElement))
      For Each E As GH_PatternElement In element_list
        Me.AppendElement(E)
      Next
    End Sub
    ''' <summary>
    ''' A wildcard always starts a new segment, and so does the first element after a wildcard. Any
    ''' other element extends the last fixed segment. Example: 0, *, 2, 3 gives segments [0], [*],
    ''' [2, 3].
    ''' </summary>
    Public Sub AppendElement(ByVal e As GH_PatternElement)
      If (e.Type = GH_PatternType.WildCard) Then
        Me.AppendAsNewSegment(e)
      ElseIf (m_elements.Count = 0) Then
        Me.AppendAsNewSegment(e)
      ElseIf (Me.EndsWith(GH_PatternType.WildCard)) Then
        Me.AppendAsNewSegment(e)
      Else
        Me.AppendToLastSegment(e)
      End If
    End Sub
    ''' <summary>
    ''' The new segment receives its element at once, which keeps the rule that no segment is empty;
    ''' EndsWith and Match index element 0 without checking.
    ''' </summary>
    Private Sub AppendAsNewSegment(ByVal e As GH_PatternElement)
      m_elements.Add(New List(Of GH_PatternElement)(1))
      Me.AppendToLastSegment(e)
    End Sub
    Private Sub AppendToLastSegment(ByVal e As GH_PatternElement)
      m_elements(m_elements.Count - 1).Add(e)
    End Sub
    Private ReadOnly Property StartsWith(ByVal type As GH_PatternType) As Boolean
      Get
        If (m_elements.Count = 0) Then Return False
        Return (m_elements(0)(0).Type = type)
      End Get
    End Property
    ''' <summary>
    ''' Looks only at the last element of the last segment, which is enough because a wildcard is
    ''' always alone in its segment.
    ''' </summary>
    Private ReadOnly Property EndsWith(ByVal type As GH_PatternType) As Boolean
      Get
        If (m_elements.Count = 0) Then Return False

        Dim lst As List(Of GH_PatternElement) = m_elements(m_elements.Count - 1)
        Return (lst(lst.Count - 1).Type = type)
      End Get
    End Property
#End Region

#Region "MATCH CODE"
    ''' <summary>
    ''' A null pattern throws here, while a null path simply fails to match. Both argument orders
    ''' and both operators lead to Match.
    ''' </summary>
    Public Shared Operator =(ByVal path As GH_Path, ByVal pattern As GH_Pattern) As Boolean
      If (pattern Is Nothing) Then Throw New ArgumentNullException("pattern", "Pattern cannot be null")
      Return pattern.Match(path)
    End Operator
    Public Shared Operator <>(ByVal path As GH_Path, ByVal pattern As GH_Pattern) As Boolean
      Return Not (path = pattern)
    End Operator
    Public Shared Operator =(ByVal pattern As GH_Pattern, ByVal path As GH_Path) As Boolean
      Return path = pattern
    End Operator
    Public Shared Operator <>(ByVal pattern As GH_Pattern, ByVal path As GH_Path) As Boolean
      Return Not (path = pattern)
    End Operator

    ''' <summary>
    ''' Null paths, null patterns and empty patterns never match.
    ''' </summary>
    Public Function Match(ByVal path As GH_Path) As Boolean
      If (path Is Nothing) Then Return False
      If (m_elements Is Nothing) Then Return False
      If (m_elements.Count = 0) Then Return False

      ' A single-element pattern needs no recursion: a lone wildcard accepts a path of any length,
      ' and every other type requires a path of exactly one index.
      If (m_elements.Count = 1 AndAlso m_elements(0).Count = 1) Then
        Select Case m_elements(0)(0).Type
          Case GH_PatternType.WildCard
            Return True
          Case GH_PatternType.AnyDigit
            Return (path.Length = 1)
          Case GH_PatternType.Number
            Return (path.Length = 1) AndAlso (m_elements(0)(0).Match(path(0)))
          Case GH_PatternType.Range
            Return (path.Length = 1) AndAlso (m_elements(0)(0).Match(path(0)))
          Case GH_PatternType.Group
            Return (path.Length = 1) AndAlso (m_elements(0)(0).Match(path(0)))
        End Select
      End If

      Return Match(path, 0, 0)
    End Function
    ''' <summary>
    ''' Reports whether segments s_i onward can match path indices p_i onward. Example: pattern
    ''' "0;*;2" against {0,1,2} matches [0] at index 0; the wildcard then tries index 1, where
    ''' FindNext finds 2 at index 2 and the match ends exactly at the path end.
    ''' </summary>
    Private Function Match(ByVal path As GH_Path, ByVal p_i As Integer, ByVal s_i As Integer) As Boolean
      ' A trailing wildcard absorbs whatever is left of the path.
      If (m_elements(s_i)(0).Type = GH_PatternType.WildCard) Then
        Dim n_i As Integer = s_i + 1
        If (n_i >= m_elements.Count) Then Return True

        Dim p_j As Integer = p_i
        ' Lets the wildcard cover zero or more indices by trying the next segment at each later
        ' start. The body runs once even when p_i is already past the path end.
        Do
          If (Match(path, p_j, n_i)) Then Return True
          p_j += 1
        Loop While (p_j < path.Length)
        Return False
      End If

      Dim search_from_index As Integer = p_i

      While (search_from_index < path.Length)
        Dim p_k As Integer = FindNext(path, m_elements(s_i), search_from_index)
        If (p_k < 0) Then Return False
        ' A leading fixed segment has no wildcard before it, so it must begin at index 0.
        If (s_i = 0) AndAlso (p_k > 0) Then Return False

        ' The next search starts one index further on, so that a failed continuation can be
        ' retried from a later position of the same segment.
        search_from_index = p_k + 1
        Dim S_end As Integer = p_k + m_elements(s_i).Count
        Dim S_idx As Integer = s_i + 1

        ' A trailing fixed segment must end at the last index. A failure here is retried by the
        ' enclosing wildcard loop at later starts.
        If (S_idx >= m_elements.Count) Then
          If (S_end >= path.Length) Then Return True
          Return False
        End If

        'Get circular.
        If (Match(path, S_end, S_idx)) Then Return True
      End While
      Return False
    End Function
    ''' <summary>
    ''' Returns the first start index at or after p_i from which every element of S matches
    ''' consecutive path indices, or -1. Example: with a path of length 3 and a segment of two
    ''' elements, only starts p_i to 1 are tried.
    ''' </summary>
    Private Function FindNext(ByVal path As GH_Path, ByVal S As List(Of GH_PatternElement), ByVal p_i As Integer) As Integer
      If (p_i > path.Length - S.Count) Then Return -1   'Path is exhausted.

      For i As Integer = p_i To path.Length - S.Count
        Dim OK As Boolean = True
        For j As Integer = 0 To S.Count - 1
          If (Not S(j).Match(path(i + j))) Then
            OK = False
            Exit For
          End If
        Next
        If (OK = True) Then Return i
      Next
      Return -1
    End Function
#End Region

  End Class
End Namespace
