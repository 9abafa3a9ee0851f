' Models a path as an ordered list of integer indices held in m_path, compared lexicographically
' with a shorter matching prefix sorting first, and converted to and from text such as {0:1:2}.
' The comparison operators, CompareTo and the nested length-first comparer all walk the arrays
' element by element. The Append, Prepend and Cull methods build new paths and leave the source
' unchanged, while the indexer and InternalPath expose the array for in-place change. Text parsing
' tries a strict brace form and then a loose digits-and-separators form. Serialization stores the
' ToString text under "path" and reads it back through the same parser.
Option Strict On

Imports System
Imports System.Collections.Generic
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Data

    ''' <summary>
    ''' The debugger shows a path through DebuggerDisplay, which is its ToString text, e.g. {0:1}.
    ''' </summary>
    <System.Diagnostics.DebuggerDisplay("{DebuggerDisplay}")> _
    Public Class GH_Path
        Implements IComparable(Of GH_Path), IComparer(Of GH_Path), _
            GH_IO.GH_ISerializable

        ''' <summary>
        ''' Orders paths by length first and falls back to CompareTo only for equal lengths, so {5}
        ''' comes before {0;0} here although CompareTo puts {5} after it.
        ''' </summary>
        Public Class PathLengthComparer
            Implements IComparer(Of GH_Path)

            Public Function Compare(ByVal x As GH_Path, ByVal y As GH_Path) As Integer Implements System.Collections.Generic.IComparer(Of GH_Path).Compare
                Dim lx As Integer
                Dim ly As Integer

                lx = x.Length
                ly = y.Length

                If (lx = ly) Then
                    Return x.CompareTo(y)
                End If

                Return lx.CompareTo(ly)
            End Function
        End Class

        ''' <summary>
        ''' The indices, outermost first. Every constructor, FromString_Array and the InternalPath
        ''' setter leave it a non-Nothing array, with the empty array standing for the empty path.
        ''' </summary>
        Private m_path As Integer()

        Public Sub New()
            Me.m_path = New Integer() {}
        End Sub

        Public Sub New(ByVal index As Integer)
            Me.m_path = New Integer() {index}
        End Sub

        ''' <summary>
        ''' The array is cloned, so later changes to the caller's array do not reach the path;
        ''' Nothing or no arguments give the empty path.
        ''' </summary>
        Public Sub New(ByVal ParamArray args As Integer())
            If (args Is Nothing OrElse args.Length = 0) Then
                Me.m_path = New Integer() {}
                Return
            End If

            Me.m_path = CType(args.Clone, Integer())
        End Sub

        ''' <summary>
        ''' Passes the other path's array to the ParamArray constructor, which clones it, so the two
        ''' paths never share storage. Other must not be Nothing.
        ''' </summary>
        Public Sub New(ByVal Other As GH_Path)
            Me.New(Other.m_path)
        End Sub


#Region "operators"


        ''' <summary>
        ''' Element-wise equality. Both operands are read through Length, so neither may be Nothing;
        ''' IsCoincident adds that check.
        ''' </summary>
        Public Shared Operator =(ByVal A As GH_Path, ByVal B As GH_Path) As Boolean
            Dim lenA As Integer
            Dim lenB As Integer

            lenA = A.Length
            lenB = B.Length

            If (lenA <> lenB) Then Return False
            If (lenA = 0) Then Return True

            For i As Integer = 0 To (lenA - 1)
                If (A.m_path(i) <> B.m_path(i)) Then Return False
            Next

            Return True
        End Operator

        ''' <summary>
        ''' Exact negation of =, with the same requirement that neither operand is Nothing.
        ''' </summary>
        Public Shared Operator <>(ByVal A As GH_Path, ByVal B As GH_Path) As Boolean
            Dim lenA As Integer
            Dim lenB As Integer

            lenA = A.Length
            lenB = B.Length

            If (lenA <> lenB) Then Return True
            If (lenA = 0) Then Return False

            For i As Integer = 0 To (lenA - 1)
                If (A.m_path(i) <> B.m_path(i)) Then Return True
            Next

            Return False
        End Operator

        ''' <summary>
        ''' Lexicographic order over the shared leading elements; when those all match, the shorter
        ''' path is the lesser. Examples: {0;1} &lt; {0;1;2} is True, {1} &lt; {0;5} is False
        ''' because 1 &gt; 0 decides first, and {} is less than any non-empty path.
        ''' </summary>
        Public Shared Operator <(ByVal A As GH_Path, ByVal B As GH_Path) As Boolean
            Dim lenA As Integer
            Dim lenB As Integer

            lenA = A.Length
            lenB = B.Length

            If (lenA < lenB) Then
                If (lenA = 0) Then Return True

                For i As Integer = 0 To (lenA - 1)
                    If (A.m_path(i) < B.m_path(i)) Then
                        Return True
                    ElseIf (A.m_path(i) > B.m_path(i)) Then
                        Return False
                    End If
                Next

                ' Every element of A matched the start of B, so A is a strict prefix of B and
                ' therefore smaller.
                Return True

            ElseIf (lenA > lenB) Then
                If (lenB = 0) Then Return False

                For i As Integer = 0 To (lenB - 1)
                    If (A.m_path(i) < B.m_path(i)) Then
                        Return True
                    ElseIf (A.m_path(i) > B.m_path(i)) Then
                        Return False
                    End If
                Next

                Return False

            Else 'If (lenA = lenB) Then
                If (lenA = 0) Then Return False

                For i As Integer = 0 To (lenA - 1)
                    If (A.m_path(i) < B.m_path(i)) Then
                        Return True
                    ElseIf (A.m_path(i) > B.m_path(i)) Then
                        Return False
                    End If
                Next
                Return False
            End If
        End Operator

        ''' <summary>
        ''' Mirror of &lt;: the first differing element decides, otherwise the longer path is the
        ''' greater, so {0;1;2} &gt; {0;1} is True and two equal paths give False.
        ''' </summary>
        Public Shared Operator >(ByVal A As GH_Path, ByVal B As GH_Path) As Boolean
            Dim lenA As Integer
            Dim lenB As Integer

            lenA = A.Length
            lenB = B.Length

            If (lenA < lenB) Then
                If (lenA = 0) Then Return False

                For i As Integer = 0 To (lenA - 1)
                    If (A.m_path(i) < B.m_path(i)) Then
                        Return False
                    ElseIf (A.m_path(i) > B.m_path(i)) Then
                        Return True
                    End If
                Next

                Return False

            ElseIf (lenA > lenB) Then
                If (lenB = 0) Then Return True

                For i As Integer = 0 To (lenB - 1)
                    If (A.m_path(i) < B.m_path(i)) Then
                        Return False
                    ElseIf (A.m_path(i) > B.m_path(i)) Then
                        Return True
                    End If
                Next

                Return True

            Else 'If (lenA = lenB) Then
                If (lenA = 0) Then Return False

                For i As Integer = 0 To (lenA - 1)
                    If (A.m_path(i) < B.m_path(i)) Then
                        Return False
                    ElseIf (A.m_path(i) > B.m_path(i)) Then
                        Return True
                    End If
                Next
                Return False
            End If
        End Operator


#End Region '//operators


#Region "ipaths"


        ''' <summary>
        ''' Reads or writes one index in place, and an index outside 0 to Length-1 throws. Writing
        ''' changes the path's hash and sort position, which matters for a path held as a dictionary
        ''' key or in a sorted collection.
        ''' </summary>
        Default Public Property Dimension(ByVal index As Integer) As Integer
            Get
                Return Me.m_path(index)
            End Get
            Set(ByVal value As Integer)
                Me.m_path(index) = value
            End Set
        End Property

        ''' <summary>
        ''' Same ordering as the &lt; and &gt; operators, returned as -1, 0 or 1. A Nothing argument
        ''' gives 1, so Nothing sorts before every path. Example: {0;2} against {0;1;5}: the lengths
        ''' differ, element 1 gives 2 &gt; 1, and the result is 1.
        ''' </summary>
        Public Function CompareTo(ByVal other As GH_Path) As Integer Implements System.IComparable(Of GH_Path).CompareTo
            Dim lenA As Integer
            Dim lenB As Integer

            If (other Is Nothing) Then Return 1
            lenA = Me.m_path.Length
            lenB = other.m_path.Length

            If (lenA = lenB) Then
                If (lenA = 0) Then Return 0
                For i As Integer = 0 To (lenA - 1)
                    If (Me.m_path(i) < other.m_path(i)) Then
                        Return -1
                    ElseIf (Me.m_path(i) > other.m_path(i)) Then
                        Return 1
                    End If
                Next
                Return 0
            End If

            If (lenA < lenB) Then
                If (lenA = 0) Then Return -1
                For i As Integer = 0 To (lenA - 1)
                    If (Me.m_path(i) < other.m_path(i)) Then
                        Return -1
                    ElseIf (Me.m_path(i) > other.m_path(i)) Then
                        Return 1
                    End If
                Next
                ' Me matched the start of other, so it is a strict prefix and sorts first.
                Return -1
            End If

            If (lenB = 0) Then Return 1
            For i As Integer = 0 To (lenB - 1)
                If (Me.m_path(i) < other.m_path(i)) Then
                    Return -1
                ElseIf (Me.m_path(i) > other.m_path(i)) Then
                    Return 1
                End If
            Next
            ' Other is a strict prefix of Me, so Me sorts after it.
            Return 1
        End Function

        ''' <summary>
        ''' Lets a GH_Path instance act as an IComparer with the natural order; x must not be
        ''' Nothing.
        ''' </summary>
        Public Function Compare(ByVal x As GH_Path, ByVal y As GH_Path) As Integer Implements System.Collections.Generic.IComparer(Of GH_Path).Compare
            Return x.CompareTo(y)
        End Function


        ''' <summary>
        ''' Brace form with ':' between indices, e.g. {0:1:2}; the empty path gives {}.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me.Format("{{{0}}}", ":")
        End Function

        Public Overloads Function ToString(ByVal bIncludeBrackets As Boolean) As String
            If (bIncludeBrackets) Then Return Me.Format("{{{0}}}", ":")
            Return Me.Format("{0}", ":")
        End Function

        ''' <summary>
        ''' format_provider is a String.Format pattern that receives the joined indices as {0}.
        ''' Example: indices 0, 1, 2 with separator ':' join to 0:1:2, and the pattern {{{0}}} wraps
        ''' them in braces as {0:1:2}.
        ''' </summary>
        Public Function Format(ByVal format_provider As String, ByVal separator As String) As String
            Dim sb As System.Text.StringBuilder

            If (Me.m_path Is Nothing) Then Return String.Format(format_provider, "null")

            sb = New System.Text.StringBuilder
            For i As Integer = 0 To (Me.m_path.Length - 1)
                If (i = 0) Then
                    sb.Append(Me.m_path(i).ToString)
                Else
                    sb.Append(separator & Me.m_path(i).ToString)
                End If
            Next

            Return String.Format(format_provider, sb.ToString)
        End Function

        ''' <summary>
        ''' Hashes the text made of each index followed by ';', e.g. {0;1} hashes the string 0;1;.
        ''' Paths equal under = build the same text and so share a hash; the empty path gives 0.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Dim c As String

            If (Me.m_path Is Nothing) Then Return 0
            If (Me.m_path.Length = 0) Then Return 0

            c = String.Empty
            For i As Integer = 0 To (Me.m_path.Length - 1)
                c = c & CType(Me.m_path(i), String) & ";"
            Next

            Return c.GetHashCode
        End Function

        ''' <summary>
        ''' Nothing, "" or "{}" gives the empty path. Otherwise the strict brace syntax is tried first,
        ''' then the loose one. If both fail, m_path keeps its previous value.
        ''' </summary>
        Public Function FromString(ByVal s As String) As Boolean
            If (String.IsNullOrEmpty(s)) Then
                Me.m_path = New Integer() {}
                Return True
            End If

            ' Text made by ToString, e.g. {0:1}, fails the strict parser, which splits only on
            ' ';', and is then read by the loose parser, which turns ':' into ';'.
            If (Me.FromString_Tight(s)) Then Return True
            If (Me.FromString_Loose(s)) Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Accepts "null path" in any case as the empty path. Otherwise it drops the lowercase word
        ''' "path", requires both braces, removes them and splits on ';'. Example: "path {0;1}"
        ''' becomes 0;1 and then indices 0 and 1; Integer.TryParse tolerates surrounding spaces, so
        ''' "{ 0 ; 1 }" also parses.
        ''' </summary>
        Private Function FromString_Tight(ByVal s As String) As Boolean
            If (s.Equals("null path", StringComparison.OrdinalIgnoreCase)) Then
                Me.m_path = New Integer() {}
                Return True
            End If

            s = s.Replace("path", String.Empty)
            s = s.Trim

            If (Not s.Contains("{") OrElse Not s.Contains("}")) Then Return False
            s = s.Replace("{", String.Empty)
            s = s.Replace("}", String.Empty)
            ' Only braces with nothing at all between them reach this branch; "{;}" instead splits
            ' into no parts and FromString_Array rejects it.
            If (s.Length = 0) Then
                Me.m_path = New Integer() {}
                Return True
            End If

            Return Me.FromString_Array(s.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries))
        End Function

        ''' <summary>
        ''' Treats ',', ':', space, '/' and '\' as separators, then discards every character that is
        ''' neither a digit nor ';'. Example: "a 0, 1" becomes ";0;;1" and yields indices 0 and 1.
        ''' Text with no digits and no separators returns False.
        ''' </summary>
        Private Function FromString_Loose(ByVal s As String) As Boolean
            Dim keep As List(Of Char)

            s = s.Trim
            s = s.Replace(",", ";")
            s = s.Replace(":", ";")
            s = s.Replace(" ", ";")
            s = s.Replace("/", ";")
            s = s.Replace("\", ";")

            keep = New List(Of Char)
            For Each c As Char In s
                If (c = ";"c) Then
                    keep.Add(c)
                ElseIf Char.IsDigit(c) Then
                    keep.Add(c)
                End If
            Next

            If (keep.Count = 0) Then Return False

            s = New String(keep.ToArray)
            Return Me.FromString_Array(s.Split(";".ToCharArray, StringSplitOptions.RemoveEmptyEntries))
        End Function

        ''' <summary>
        ''' Every part must parse, or m_path is left as it was. An empty part list is rejected, so
        ''' text with separators but no numbers fails.
        ''' </summary>
        Private Function FromString_Array(ByVal parts As String()) As Boolean
            Dim val As Integer
            Dim path As List(Of Integer)

            If (parts Is Nothing) Then Return False
            If (parts.Length = 0) Then Return False

            path = New List(Of Integer)
            For Each s As String In parts
                If Not Integer.TryParse(s, val) Then Return False
                path.Add(val)
            Next

            Me.m_path = path.ToArray
            Return True
        End Function

#End Region '//ipaths


#Region "ipathcompatible"


        Public ReadOnly Property DebuggerDisplay() As String
            Get
                Return Me.ToString
            End Get
        End Property


        ''' <summary>
        ''' Same as = but returns False for Nothing instead of throwing.
        ''' </summary>
        Public Function IsCoincident(ByVal other As GH_Path) As Boolean
            If (other Is Nothing) Then Return False
            Return (Me = other)
        End Function

        ''' <summary>
        ''' Compares against raw indices; a call with no arguments passes an empty array and matches
        ''' only the empty path.
        ''' </summary>
        Public Function IsCoincident(ByVal ParamArray index_list As Integer()) As Boolean
            Dim lenA, lenB As Integer

            If (index_list Is Nothing) Then Return False

            lenA = Me.Length
            lenB = index_list.Length

            If (lenA <> lenB) Then Return False
            If (lenA = 0) Then Return True

            For i As Integer = 0 To (lenA - 1)
                If (Me.m_path(i) <> index_list(i)) Then Return False
            Next

            Return True
        End Function

        ''' <summary>
        ''' True only when potential_ancestor is strictly shorter and equals the leading elements of
        ''' Me. additional_generations is set to the length difference even when the result is
        ''' False. Example: {0;1;2} with {0} gives True and 2; equal paths give 0 and False.
        ''' potential_ancestor must not be Nothing.
        ''' </summary>
        Public Function IsAncestor(ByVal potential_ancestor As GH_Path, ByRef additional_generations As Integer) As Boolean
            Dim lenA, lenB As Integer

            lenA = Me.Length
            lenB = potential_ancestor.Length
            additional_generations = (lenA - lenB)

            If (additional_generations <= 0) Then Return False

            For i As Integer = 0 To (lenB - 1)
                If (Me.m_path(i) <> potential_ancestor.m_path(i)) Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' Returns a new path and leaves Me unchanged. Example: {0;1} with 7 gives {7;0;1}.
        ''' </summary>
        Public Function PrependElement(ByVal index As Integer) As GH_Path
            Dim elPath As New GH_Path
            ' ReDim takes an upper bound equal to the old length, so the new array is one element
            ' longer, leaving slot 0 free for index.
            ReDim elPath.m_path(Me.m_path.Length)
            elPath.m_path(0) = index
            Array.Copy(Me.m_path, 0, elPath.m_path, 1, Me.m_path.Length)
            Return elPath
        End Function

        ''' <summary>
        ''' Splits text shaped like a path, "{a;b;c}" with an optional item part "(i)" or "[i]",
        ''' into the texts of its elements and of its item. The elements are not parsed. Returns
        ''' False when the text has no braces.
        ''' </summary>
        Public Shared Function SplitPathLikeString(ByVal text As String, ByRef pathParts As String(), ByRef itemPart As String) As Boolean
            ' Outputs are cleared first, but pathParts may already be filled when the method later
            ' returns False for a malformed item part.
            pathParts = Nothing
            itemPart = Nothing
            If String.IsNullOrEmpty(text) Then Return False
            text = text.Trim()
            Dim open As Integer = text.IndexOf("{"c)
            Dim close As Integer = text.IndexOf("}"c)
            ' The trimmed text must start with '{'; a missing '}' makes close -1, which fails the
            ' check.
            If open <> 0 OrElse close < open Then Return False
            Dim inner As String = text.Substring(open + 1, close - open - 1).Trim()
            If inner.Length = 0 Then
                pathParts = New String() {}
            Else
                ' Empty entries are kept, unlike in FromString, so "{0;;1}" gives three parts with
                ' an empty middle one.
                pathParts = inner.Split(";"c)
                For i As Integer = 0 To pathParts.Length - 1
                    pathParts(i) = pathParts(i).Trim()
                Next
            End If
            Dim rest As String = text.Substring(close + 1).Trim()
            If rest.Length = 0 Then Return True
            ' Example: "{0;1}(3)" gives parts "0" and "1" and item "3", while "{0;1} x" returns
            ' False.
            If (rest.StartsWith("(") AndAlso rest.EndsWith(")")) OrElse (rest.StartsWith("[") AndAlso rest.EndsWith("]")) Then
                itemPart = rest.Substring(1, rest.Length - 2).Trim()
                Return True
            End If
            Return False
        End Function

        ''' <summary>
        ''' Returns a new path one element longer and leaves Me unchanged; {0;1} with 5 gives
        ''' {0;1;5}.
        ''' </summary>
        Public Function AppendElement(ByVal index As Integer) As GH_Path
            Dim len As Integer
            Dim elPath As GH_Path

            len = Me.m_path.Length
            If (len = 0) Then Return New GH_Path(index)

            elPath = New GH_Path
            Array.Resize(Of Integer)(elPath.m_path, len + 1)
            Array.Copy(Me.m_path, elPath.m_path, len)
            elPath.m_path(len) = index

            Return elPath
        End Function

        ''' <summary>
        ''' Drops the last index into a new path; {0;1;2} gives {0;1}, and a path of length 0 or 1
        ''' gives the empty path.
        ''' </summary>
        Public Function CullElement() As GH_Path
            Dim len As Integer
            Dim elPath As GH_Path

            len = Me.m_path.Length
            If (len < 2) Then Return New GH_Path

            elPath = New GH_Path
            Array.Resize(Of Integer)(elPath.m_path, len - 1)
            Array.Copy(Me.m_path, elPath.m_path, (len - 1))

            Return elPath
        End Function

        ''' <summary>
        ''' Drops the first index into a new path; {0;1;2} gives {1;2}, and length 0 or 1 gives the
        ''' empty path.
        ''' </summary>
        Public Function CullFirstElement() As GH_Path
            Dim len As Integer
            Dim elPath As GH_Path

            len = Me.m_path.Length
            If (len < 2) Then Return New GH_Path

            elPath = New GH_Path
            Array.Resize(Of Integer)(elPath.m_path, len - 1)
            Array.Copy(Me.m_path, 1, elPath.m_path, 0, (len - 1))

            Return elPath
        End Function

        ''' <summary>
        ''' Exposes the live array with no copy in either direction, so changes to it change this
        ''' path; Nothing is stored as the empty array. Indices gives a detached copy instead.
        ''' </summary>
        Public Property InternalPath() As Integer()
            Get
                Return Me.m_path
            End Get
            Set(ByVal value As Integer())
                If (value Is Nothing) Then
                    Me.m_path = New Integer() {}
                Else
                    Me.m_path = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' A copy of the indices of this path.
        ''' </summary>
        Public ReadOnly Property Indices() As Integer()
            Get
                Return CType(Me.m_path.Clone(), Integer())
            End Get
        End Property

        Public ReadOnly Property Length() As Integer
            Get
                Return Me.m_path.Length
            End Get
        End Property


#End Region '//ipathcompatible


#Region "igh_iserialize"


        ''' <summary>
        ''' Stores the ToString text, e.g. {0:1}, under the key "path".
        ''' </summary>
        Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
            writer.SetString("path", Me.ToString)
            Return True
        End Function

        ''' <summary>
        ''' A Nothing or empty string reads as the empty path; a string neither parser accepts
        ''' returns False and keeps the previous indices.
        ''' </summary>
        Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
            Dim s As String

            s = reader.GetString("path")
            Return Me.FromString(s)
        End Function


#End Region '//igh_iserialize


    End Class 'GH_Path


End Namespace 'Grasshopper.Kernel.Data
