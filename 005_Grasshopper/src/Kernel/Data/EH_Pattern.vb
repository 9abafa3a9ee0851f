' Parses and evaluates masks that decide whether a data-tree path, a sequence of integer indices,
' has a given shape. A mask string such as "0;*;[1-4]" is first normalised by ReplaceRangeChars
' and then split on semicolons. Each token becomes an EH_PatternElement: a single number, an
' inclusive range, a group of values, any-one-index "?" or the wildcard "*"; the first three can
' be inverted with "!". AppendElement packs elements into segments so that every wildcard stands
' alone and consecutive non-wildcard elements share a segment. Match then walks the segments
' recursively: the first fixed run is anchored at index 0, the last fixed run at the path end, and
' each wildcard absorbs zero or more indices.
Option Strict On

Imports System
Imports System.Collections.Generic
Imports System.ComponentModel

Namespace Grasshopper.Kernel.Data


    ''' <summary>
    ''' One position test in a mask. m_type selects the test and m_tags holds its operands: one
    ''' value for Number, the sorted lower and upper bounds for Range, and every listed value for
    ''' Group. None, AnyDigit and WildCard use no tags.
    ''' </summary>
    Public Class EH_PatternElement


        ''' <summary>
        ''' A new element has type None and no tags, which Match treats as matching nothing; the
        ''' shared factories below assign a type through the protected setters.
        ''' </summary>
        Public Sub New()
            Me.m_invert = False
            Me.m_type = EH_PatternType.None
            Me.m_tags = New List(Of Integer)
        End Sub


        Private m_invert As Boolean
        Private m_type As EH_PatternType
        Private m_tags As List(Of Integer)


        ''' <summary>
        ''' Each factory starts from a fresh element, so the setter adds its tags to an empty list.
        ''' For the three value-based kinds, Invert is applied after the setter.
        ''' </summary>
        Public Shared Function WildCardElement() As EH_PatternElement
            Dim ee As EH_PatternElement

            ee = New EH_PatternElement
            ee.SetWildCard()
            Return ee
        End Function

        Public Shared Function AnyDigitElement() As EH_PatternElement
            Dim ee As EH_PatternElement

            ee = New EH_PatternElement
            ee.SetAnyDigit()
            Return ee
        End Function

        Public Shared Function NumberElement(ByVal number As Integer, ByVal bInvert As Boolean) As EH_PatternElement
            Dim ee As EH_PatternElement

            ee = New EH_PatternElement
            ee.SetNumber(number)
            ee.Invert = bInvert
            Return ee
        End Function

        ''' <summary>
        ''' Bounds may be given in either order because SetRange stores them sorted; for example,
        ''' RangeElement(5, 2, False) keeps tags {2, 5}.
        ''' </summary>
        Public Shared Function RangeElement(ByVal lower As Integer, ByVal upper As Integer, ByVal bInvert As Boolean) As EH_PatternElement
            Dim ee As EH_PatternElement

            ee = New EH_PatternElement
            ee.SetRange(lower, upper)
            ee.Invert = bInvert
            Return ee
        End Function

        Public Shared Function GroupElement(ByVal numbers As IEnumerable(Of Integer), ByVal bInvert As Boolean) As EH_PatternElement
            Dim ee As EH_PatternElement

            ee = New EH_PatternElement
            ee.SetGroup(numbers)
            ee.Invert = bInvert
            Return ee
        End Function


        Public Overrides Function ToString() As String
            Select Case Me.m_type

                Case EH_PatternType.None
                    Return "<none>"

                Case EH_PatternType.AnyDigit
                    Return "?"

                Case EH_PatternType.WildCard
                    Return "*"

                Case EH_PatternType.Number
                    If (Me.m_invert) Then
                        Return String.Format("!{0}", Me.m_tags(0))
                    Else
                        Return String.Format("{0}", Me.m_tags(0))
                    End If

                Case EH_PatternType.Range
                    If (Me.m_invert) Then
                        Return String.Format("[!{0}-{1}]", Me.m_tags(0), Me.m_tags(1))
                    Else
                        Return String.Format("[{0}-{1}]", Me.m_tags(0), Me.m_tags(1))
                    End If

                Case EH_PatternType.Group
                    Dim m As String
                    m = String.Empty
                    For i As Integer = 0 To (Me.m_tags.Count - 1)
                        If (i = 0) Then
                            m = Me.m_tags(i).ToString
                        Else
                            m = m & "|" & Me.m_tags(i).ToString
                        End If
                    Next
                    If (Me.m_invert) Then
                        Return String.Format("[!{0}]", m)
                    Else
                        Return String.Format("[{0}]", m)
                    End If

                Case Else
                    Return "<invalid>"

            End Select
        End Function

        Protected Sub Clear()
            Me.m_invert = False
            Me.m_type = EH_PatternType.None
            Me.m_tags.Clear()
        End Sub

        Protected Sub SetAnyDigit()
            Me.m_type = EH_PatternType.AnyDigit
        End Sub

        Protected Sub SetWildCard()
            Me.m_type = EH_PatternType.WildCard
        End Sub

        Protected Sub SetNumber(ByVal number As Integer)
            Me.m_type = EH_PatternType.Number
            Me.m_tags.Add(number)
        End Sub

        Protected Sub SetRange(ByVal lower As Integer, ByVal upper As Integer)
            Me.m_type = EH_PatternType.Range
            Me.m_tags.Add(Math.Min(lower, upper))
            Me.m_tags.Add(Math.Max(lower, upper))
        End Sub

        ''' <summary>
        ''' Values keep their given order and duplicates are not removed; Match only needs one of
        ''' them to equal the index.
        ''' </summary>
        Protected Sub SetGroup(ByVal numbers As IEnumerable(Of Integer))
            Me.m_type = EH_PatternType.Group
            For Each n As Integer In numbers
                Me.m_tags.Add(n)
            Next
        End Sub


        Public Property Invert() As Boolean
            Get
                Return Me.m_invert
            End Get
            Set(ByVal value As Boolean)
                Me.m_invert = value
            End Set
        End Property

        Public ReadOnly Property Type() As EH_PatternType
            Get
                Return Me.m_type
            End Get
        End Property

        ''' <summary>
        ''' Returns the element's own list rather than a copy, so changes made through it alter what
        ''' Match tests.
        ''' </summary>
        Public ReadOnly Property Tags() As List(Of Integer)
            Get
                Return Me.m_tags
            End Get
        End Property


        ''' <summary>
        ''' Tests one path index against this element. Range bounds are inclusive at both ends, and
        ''' Invert flips the outcome for Number, Range and Group, so an inverted range [2-5] rejects
        ''' 3 but accepts 7. AnyDigit and WildCard accept any index, while None accepts none.
        ''' </summary>
        Public Function Match(ByVal index As Integer) As Boolean
            Select Case Me.m_type

                Case EH_PatternType.None
                    Return (False)

                Case EH_PatternType.AnyDigit
                    Return (True)

                Case EH_PatternType.WildCard
                    Return (True)

                Case EH_PatternType.Number
                    If (Me.m_invert) Then
                        Return Not (Me.m_tags(0) = index)
                    Else
                        Return (Me.m_tags(0) = index)
                    End If

                Case EH_PatternType.Range
                    If (Me.m_invert) Then
                        If (Me.m_tags(0) <= index AndAlso Me.m_tags(1) >= index) Then Return (False)
                        Return (True)
                    Else
                        If (Me.m_tags(0) > index OrElse Me.m_tags(1) < index) Then Return (False)
                        Return True
                    End If

                ' The group's tags are scanned in order and the first equal value decides the
                ' result; reaching the end means no tag matched.
                Case EH_PatternType.Group
                    For i As Integer = 0 To (Me.m_tags.Count - 1)
                        If (Me.m_tags(i) = index) Then
                            If Me.m_invert Then Return (False)
                            Return (True)
                        End If
                    Next
                    If (Me.m_invert) Then Return (True)
                    Return (False)

                Case Else
                    Return Nothing
            End Select
        End Function


    End Class 'EH_PatternElement


    ''' <summary>
    ''' Holds a parsed mask as a list of segments in m_S. A segment is never empty, and it is either
    ''' a single wildcard or a run of non-wildcard elements that must match consecutive path
    ''' indices. For "0;1;*;?" the segments are [0,1], [*] and [?].
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("{ToString()}")> _
    Public Class EH_Pattern


        Public Sub New()
            Me.m_S = New List(Of List(Of EH_PatternElement))
        End Sub


        ''' <summary>
        ''' ToString, FromString and the public Match guard against a Nothing list, but the private
        ''' matching helpers assume it holds at least one segment.
        ''' </summary>
        Protected m_S As List(Of List(Of EH_PatternElement))


        ''' <summary>
        ''' Joins every element of every segment with ";", so segment boundaries are not written
        ''' out. FromString still rebuilds the same segmentation, because AppendElement derives it
        ''' from the order of the elements alone.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim appender As String

            If (Me.m_S Is Nothing) Then Return "null pattern"
            If (Me.m_S.Count = 0) Then Return "empty pattern"

            appender = Nothing
            For i As Integer = 0 To (Me.m_S.Count - 1)
                For j As Integer = 0 To (Me.m_S(i).Count - 1)
                    If (appender Is Nothing) Then
                        appender = Me.m_S(i)(j).ToString
                    Else
                        appender = appender & ";" & Me.m_S(i)(j).ToString
                    End If
                Next
            Next

            Return appender
        End Function

        ''' <summary>
        ''' Replaces the current contents with the mask parsed from s_pat and returns False at the
        ''' first bad token, with msg saying why. Elements appended before a failing token stay in
        ''' m_S. Only the Catch path clears the list, and that path leaves msg unset.
        ''' </summary>
        Public Function FromString(ByVal s_pat As String, Optional ByRef msg As String = Nothing) As Boolean
            Dim segs As String()

            If (Me.m_S Is Nothing) Then
                Me.m_S = New List(Of List(Of EH_PatternElement))
            Else
                Me.m_S.Clear()
            End If

            Try

                'STEP 1:
                'Put into 'Group' notation...
                'Convert:
                '   {  to  [
                '   (  to  [
                '   }  to  ]
                '   )  to  ]
                '   ,  to  ;
                '   :  to  ;
                Dim chars As Char()
                chars = s_pat.ToCharArray
                Me.ReplaceRangeChars(chars)
                s_pat = New String(chars)

                'STEP 2:
                'Tokenize by semicolon...
                segs = s_pat.Split(";".ToCharArray, StringSplitOptions.None)
                ' The split keeps empty entries, so an empty mask, or a leading, trailing or
                ' doubled semicolon, is rejected here with the position of the empty token.
                For i As Integer = 0 To (segs.Length - 1)
                    If (String.IsNullOrEmpty(segs(i))) Then
                        msg = String.Format("Empty segment at index {0}", i)
                        Return False
                    End If

                    Select Case segs(i).ToUpperInvariant

                        Case "<NONE>"
                            Continue For

                        Case "?"
                            Me.AppendElement(EH_PatternElement.AnyDigitElement)

                        Case "*"
                            Me.AppendElement(EH_PatternElement.WildCardElement)

                        Case Else
                            Dim bInvert As Boolean
                            Dim bGroup As Boolean

                            ' A "!" anywhere in the token marks inversion and every "!" is then
                            ' stripped, so "!7" and "7!" both give an inverted Number 7.
                            bInvert = segs(i).Contains("!")
                            If (bInvert) Then segs(i) = segs(i).Replace("!", String.Empty)

                            ' Only "[" is checked here, because ReplaceRangeChars has already
                            ' turned "{" and "(" into "[". Both brackets are removed before the
                            ' contents are parsed.
                            bGroup = segs(i).Contains("[")
                            If (bGroup) Then
                                segs(i) = segs(i).Replace("[", String.Empty)
                                segs(i) = segs(i).Replace("]", String.Empty)
                            End If

                            If (bGroup) Then
                                ' "-" is tested before "|", so a token containing both goes to
                                ' ParseRange and fails there. "[3]", which has neither separator,
                                ' is refused rather than read as a number.
                                If (segs(i).Contains("-")) Then
                                    Dim er As EH_PatternElement
                                    er = Me.ParseRange(segs(i), bInvert, msg)
                                    If (er Is Nothing) Then Return False
                                    Me.AppendElement(er)
                                    Continue For
                                ElseIf (segs(i).Contains("|")) Then
                                    Dim eg As EH_PatternElement
                                    eg = Me.ParseGroup(segs(i), bInvert, msg)
                                    If (eg Is Nothing) Then Return False
                                    Me.AppendElement(eg)
                                    Continue For
                                Else
                                    msg = "Empty Range or Group found"
                                    Return False
                                End If
                            End If

                            ' A token without brackets must parse as a whole Integer. "?" and "*"
                            ' were handled above, so anything else, such as "a1", fails in
                            ' ParseNumber.
                            Dim en As EH_PatternElement
                            en = Me.ParseNumber(segs(i), bInvert, msg)
                            If (en Is Nothing) Then Return False

                            Me.AppendElement(en)

                    End Select

                Next

                Return True

            Catch ex As Exception
                Me.m_S.Clear()
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Integer.TryParse accepts surrounding white space and a leading sign, so " -2" becomes
        ''' Number -2.
        ''' </summary>
        Private Function ParseNumber(ByVal seg As String, ByVal b_invert As Boolean, ByRef msg As String) As EH_PatternElement
            Dim val As Integer

            val = -1
            If Integer.TryParse(seg, val) Then
                Return EH_PatternElement.NumberElement(val, b_invert)
            Else
                msg = "Invalid digit: " & seg
                Return Nothing
            End If
        End Function

        Private Function ParseRange(ByVal seg As String, ByVal b_invert As Boolean, ByRef msg As String) As EH_PatternElement
            Dim parts As String()
            Dim lower, upper As Integer

            ' Empty pieces are dropped and exactly two numbers must remain. "[2-5]" gives Range 2
            ' to 5, while "[2-]" and "[1-2-3]" fail the count check.
            parts = seg.Split("-".ToCharArray, StringSplitOptions.RemoveEmptyEntries)
            If (parts.Length <> 2) Then
                msg = "A Range must be defined by two integers: [A-B]"
                Return Nothing
            End If

            lower = -1
            If Not Integer.TryParse(parts(0), lower) Then
                msg = "Invalid fragment encountered in Range: " & parts(0)
                Return Nothing
            End If

            upper = -1
            If Not Integer.TryParse(parts(1), upper) Then
                msg = "Invalid fragment encountered in Range: " & parts(1)
                Return Nothing
            End If

            Return EH_PatternElement.RangeElement(lower, upper, b_invert)
        End Function

        ''' <summary>
        ''' Empty members survive the split and then fail TryParse, so "[1||2]" is rejected, while
        ''' "[1|3|5]" becomes a Group of 1, 3 and 5.
        ''' </summary>
        Private Function ParseGroup(ByVal seg As String, ByVal b_invert As Boolean, ByRef msg As String) As EH_PatternElement
            Dim parts As String()
            Dim vals As List(Of Integer)
            Dim val As Integer

            parts = seg.Split("|".ToCharArray, StringSplitOptions.None)

            vals = New List(Of Integer)
            For i As Integer = 0 To (parts.Length - 1)
                val = -1
                If Integer.TryParse(parts(i), val) Then
                    vals.Add(val)
                Else
                    msg = "Invalid member in group encountered: " & parts(i)
                    Return Nothing
                End If
            Next

            Return EH_PatternElement.GroupElement(vals, b_invert)
        End Function

        ''' <summary>
        ''' Rewrites the array in place in one pass, tracking whether the scan is inside a bracket.
        ''' Inside a bracket, ",", ";", ":" and space become "|", and "}" or ")" closes the bracket;
        ''' outside, "," and ":" become ";", and "{" or "(" opens one. Thus "{1,3,5},*" becomes
        ''' "[1|3|5];*", so group members never split the token at the semicolon stage.
        ''' </summary>
        Private Sub ReplaceRangeChars(ByRef c As Char())
            Dim bRange As Boolean

            bRange = False
            For i As Integer = 0 To (c.Length - 1)

                If (bRange) Then
                    '//To the end of the range...
                    If (c(i) = ","c OrElse c(i) = ";"c OrElse c(i) = ":"c OrElse c(i) = " "c) Then
                        c(i) = "|"c
                    ElseIf (c(i) = "}"c) Then
                        c(i) = "]"c
                    ElseIf (c(i) = ")"c) Then
                        c(i) = "]"c
                    End If
                    ' This check runs after the conversion, so a "}" or ")" that has just become
                    ' "]" also ends the bracket state.
                    If (c(i) = "]"c) Then
                        bRange = False
                    End If

                Else
                    'Outside of the range...
                    If (c(i) = ","c OrElse c(i) = ":"c) Then
                        c(i) = ";"c
                    ElseIf (c(i) = "{"c) Then
                        c(i) = "["c
                    ElseIf (c(i) = "("c) Then
                        c(i) = "["c
                    End If

                    ' Likewise, a "{" or "(" that has just been turned into "[" starts the bracket
                    ' state on this same character.
                    If (c(i) = "["c) Then
                        bRange = True
                    End If
                End If

            Next
        End Sub

        Public Sub AppendElements(ByVal element_list As IEnumerable(Of EH_PatternElement))
            For Each p As EH_PatternElement In element_list
                Me.AppendElement(p)
            Next
        End Sub

        ''' <summary>
        ''' Keeps the segment rules intact: a wildcard always opens its own segment, the element
        ''' after a wildcard opens a new one, and any other element joins the last segment.
        ''' Appending 0, 1, *, ?, 2 yields [0,1], [*], [?,2].
        ''' </summary>
        Public Sub AppendElement(ByVal e As EH_PatternElement)
            If (e.Type = EH_PatternType.WildCard) Then
                Me.AppendAsNewSegment(e)
                Return
            ElseIf (Me.m_S.Count = 0) Then
                Me.AppendAsNewSegment(e)
                Return
            ElseIf (Me.EndsWith(EH_PatternType.WildCard)) Then
                Me.AppendAsNewSegment(e)
                Return
            Else
                Me.AppendToLastSegment(e)
            End If
        End Sub

        ''' <summary>
        ''' The new segment receives its element at once, which is why EndsWith can read the last
        ''' item of any segment without checking for an empty list.
        ''' </summary>
        Private Sub AppendAsNewSegment(ByVal e As EH_PatternElement)
            Me.m_S.Add(New List(Of EH_PatternElement)(1))
            Me.AppendToLastSegment(e)
        End Sub

        Private Sub AppendToLastSegment(ByVal e As EH_PatternElement)
            Me.m_S(Me.m_S.Count - 1).Add(e)
        End Sub

        Private ReadOnly Property StartsWith(ByVal type As EH_PatternType) As Boolean
            Get
                If (Me.m_S.Count = 0) Then Return False
                Return (Me.m_S(0)(0).Type = type)
            End Get
        End Property

        ''' <summary>
        ''' Only the outer list is checked for zero count; this relies on AppendAsNewSegment never
        ''' leaving a segment empty.
        ''' </summary>
        Private ReadOnly Property EndsWith(ByVal type As EH_PatternType) As Boolean
            Get
                If (Me.m_S.Count = 0) Then Return False
                With Me.m_S(Me.m_S.Count - 1)
                    Return (.Item(.Count - 1).Type = type)
                End With
            End Get
        End Property


        ''' <summary>
        ''' Here "=" means the path fits the mask, not object equality. A Nothing pattern throws,
        ''' while a Nothing path yields False through Match. The reversed-operand and &lt;&gt;
        ''' overloads all route through this operator.
        ''' </summary>
        Public Shared Operator =(ByVal path As EH_Path, ByVal pattern As EH_Pattern) As Boolean
            If (pattern Is Nothing) Then Throw New ArgumentNullException("pattern", "Pattern cannot be null")
            Return pattern.Match(path)
        End Operator

        Public Shared Operator <>(ByVal path As EH_Path, ByVal pattern As EH_Pattern) As Boolean
            Return Not (path = pattern)
        End Operator

        Public Shared Operator =(ByVal pattern As EH_Pattern, ByVal path As EH_Path) As Boolean
            Return (path = pattern)
        End Operator

        Public Shared Operator <>(ByVal pattern As EH_Pattern, ByVal path As EH_Path) As Boolean
            Return Not (path = pattern)
        End Operator


        ''' <summary>
        ''' Rejects a Nothing path and a Nothing or empty pattern, then short-cuts masks made of one
        ''' element. "*" fits any path, even an empty one, while "?" or a single value test fits
        ''' only paths of length 1. Everything else goes to the recursive matcher, starting at path
        ''' index 0 and segment 0.
        ''' </summary>
        Public Function Match(ByVal path As EH_Path) As Boolean
            If (path Is Nothing) Then Return False
            If (Me.m_S Is Nothing) Then Return False
            If (Me.m_S.Count = 0) Then Return False
            If (Me.m_S.Count = 1 AndAlso Me.m_S(0).Count = 1) Then
                Select Case Me.m_S(0)(0).Type
                    Case EH_PatternType.WildCard
                        Return (True)
                    Case EH_PatternType.AnyDigit
                        Return (path.Length = 1)
                    Case EH_PatternType.Number, EH_PatternType.Range, EH_PatternType.Group
                        If (path.Length <> 1) Then Return False
                        Return Me.m_S(0)(0).Match(path(0))
                End Select
            End If

            'Ok, time to seriously match...
            Return Me.Match(path, 0, 0)
        End Function

        ''' <summary>
        ''' Returns whether segments s_i onward can cover path indices p_i to the end. A fixed
        ''' segment at s_i = 0 must start at index 0, and a fixed last segment must end exactly at
        ''' the path end. Any other fixed segment may start later, because it always follows a
        ''' wildcard.
        ''' </summary>
        Private Function Match(ByVal path As EH_Path, ByVal p_i As Integer, ByVal s_i As Integer) As Boolean
            Dim p_m As Integer

            ' A wildcard that is the last segment absorbs whatever remains. Otherwise each start
            ' p_w from p_i upward is tried for the next segment. Do...Loop Until tests p_w = p_i
            ' before checking the bound, so the wildcard can absorb zero indices, even when p_i is
            ' already at the path end.
            If (Me.m_S(s_i)(0).Type = EH_PatternType.WildCard) Then
                Dim s_n As Integer
                s_n = (s_i + 1)
                If (s_n >= Me.m_S.Count) Then Return True
                Dim p_w As Integer
                p_w = p_i
                Do
                    If Me.Match(path, p_w, s_n) Then Return True
                    p_w += 1
                Loop Until (p_w >= path.Length)
                Return False
            End If

            ' Trace for mask "0;*;[1-4]" and path {0,7,2}: segment [0] is found at index 0, and
            ' the wildcard then tries index 1 for [1-4]. FindNext skips 7 and finds 2 at index 2,
            ' which ends the path, so the result is True.
            p_m = p_i
            Do

                'Next matching position...
                Dim p_f As Integer
                p_f = Me.FindNext(path, Me.m_S(s_i), p_m)
                If (p_f < 0) Then Return False

                'Make certain our match is valid...
                If (s_i = 0 AndAlso p_f > 0) Then Return False

                ' Moving p_m past this hit lets the loop retry the same segment at a later
                ' position if the rest of the mask fails from here.
                p_m = (p_f + 1)

                'Get after match pointer
                Dim p_n As Integer
                p_n = (p_f + Me.m_S(s_i).Count)

                'Keep going testing
                Dim s_n As Integer
                s_n = (s_i + 1)
                ' When this fixed segment is the last one, only a hit that reaches the path end
                ' counts. A hit that ends early returns False, and the enclosing wildcard loop
                ' then tries a later start.
                If (s_n >= Me.m_S.Count) Then
                    If (p_n >= path.Length) Then Return True
                    Return False
                End If
                If Me.Match(path, p_n, s_n) Then Return True

            Loop
        End Function

        ''' <summary>
        ''' Returns the first index i at or after p_i where every element of S matches path(i + j)
        ''' for consecutive j. It returns -1 when no position matches or when fewer than S.Count
        ''' indices remain. With path {4,5,6}, S = [5,?] and p_i = 0, it returns 1.
        ''' </summary>
        Private Function FindNext(ByVal path As EH_Path, ByVal S As List(Of EH_PatternElement), ByVal p_i As Integer) As Integer
            Dim bPathMatch As Boolean

            If (p_i > (path.Length - S.Count)) Then Return -1

            For i As Integer = p_i To (path.Length - S.Count)

                'Test match each segment position
                bPathMatch = True
                For j As Integer = 0 To (S.Count - 1)

                    If Not S(j).Match(path(i + j)) Then
                        bPathMatch = False
                        Exit For
                    End If

                Next

                'Did we find a match here?
                If (bPathMatch) Then Return i

            Next

            Return -1
        End Function


    End Class 'EH_Pattern


End Namespace 'Grasshopper.Kernel.Data
