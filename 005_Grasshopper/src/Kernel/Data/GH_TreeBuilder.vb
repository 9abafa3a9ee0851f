Imports System.ComponentModel

Namespace Grasshopper.Kernel.Data
  ''' <summary>
  ''' Collects unique paths. The SortedDictionary ignores duplicates and keeps keys in GH_Path
  ''' order.
  ''' </summary>
  Public Class GH_TreeBuilder

#Region "Members"
    Protected m_set As SortedDictionary(Of GH_Path, Boolean)
#End Region

#Region "Properties - Methods - Construction"
    Public Sub New()
      m_set = New SortedDictionary(Of GH_Path, Boolean)
    End Sub

    Public Sub AddPath(ByVal p As GH_Path)
      If m_set.ContainsKey(p) Then Return
      m_set.Add(p, True)
    End Sub
    ''' <summary>
    ''' Adds p and then its culled ancestors, stopping at the first path already present. Ancestors
    ''' of a path added through AddPath are therefore not filled in.
    ''' </summary>
    Public Sub AddPathRecursive(ByVal p As GH_Path)
      If m_set.ContainsKey(p) Then Return
      m_set.Add(p, True)
      If p.Length > 0 Then
        p = p.CullElement()
        AddPathRecursive(p)
      End If
    End Sub

    ''' <summary>
    ''' Returns the paths shortest first, as GrowTree needs. List.Sort is not stable, so
    ''' equal-length paths may lose the dictionary order.
    ''' </summary>
    Public ReadOnly Property AllPaths() As List(Of GH_Path)
      Get
        Dim L As New List(Of GH_Path)(m_set.Count)
        L.AddRange(m_set.Keys)

        'Sort the Paths by length ... shortest branches first.
        Dim C As GH_Path.PathLengthComparer = New GH_Path.PathLengthComparer
        L.Sort(C)

        Return L
      End Get
    End Property

#End Region


  End Class

  ''' <summary>
  ''' Contains logic to merge, split and reduce paths
  ''' and parallel index range groups.
  ''' </summary>
  Public Structure GH_IndexRange
    Implements GH_IO.GH_ISerializable

    ''' <summary>
    ''' Both indices are inclusive. The constructor guarantees 0 &lt;= m_i0 &lt;= m_i1, but
    ''' Intersection, Split, InvalidRange and Read assign the fields directly. The default structure
    ''' is the valid single-index range 0 to 0.
    ''' </summary>
    Private m_i0 As Integer
    Private m_i1 As Integer

    ''' <summary>
    ''' Gets an IndexRange initialized with maximum value
    ''' </summary>
    Public Shared ReadOnly Property MaxValue() As GH_IndexRange
      Get
        Return New GH_IndexRange(Integer.MaxValue, Integer.MaxValue)
      End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the range with one index.
    ''' </summary>
    ''' <param name="index">The index which determines both the start and end index of the range.</param>
    Public Sub New(ByVal index As Integer)
      m_i0 = index
      m_i1 = index
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the structure
    ''' </summary>
    ''' <param name="index0">Start index.</param>
    ''' <param name="index1">End index.</param>
    Public Sub New(ByVal index0 As Integer, ByVal index1 As Integer)
      If index0 < 0 Then
        Throw (New IndexOutOfRangeException("index0 must be larger than or equal to zero"))
      End If

      If index1 < 0 Then
        Throw (New IndexOutOfRangeException("index1 must be larger than or equal to zero"))
      End If

      ' Reversed arguments are swapped rather than rejected, so New(5, 2) is 2 to 5.
      If index0 < index1 Then
        m_i0 = index0
        m_i1 = index1
      Else
        m_i0 = index1
        m_i1 = index0
      End If
    End Sub

    ''' <summary>
    ''' Unites the range with another range.
    ''' </summary>
    ''' <param name="range0">The first range.</param>
    ''' <param name="range1">The second range.</param>
    ''' <returns>A range that merges both input ranges into one. Ranges do not have to overlap.</returns>
    Public Shared Function Union(ByVal range0 As GH_IndexRange, ByVal range1 As GH_IndexRange) As GH_IndexRange
      Dim i0 As Integer = Math.Min(range0.Index0, range1.Index0)
      Dim i1 As Integer = Math.Max(range0.Index1, range1.Index1)
      Return New GH_IndexRange(i0, i1)
    End Function

    ''' <summary>
    ''' Intersects a range with another range.
    ''' </summary>
    ''' <param name="range0">The first range.</param>
    ''' <param name="range1">The second range.</param>
    ''' <returns>The intersection between the two ranges.
    ''' The resulting range might have NO length.
    ''' Use .IsValid() to check if the resulting set contains either zero or one items.</returns>
    Public Shared Function Intersection(ByVal range0 As GH_IndexRange, ByVal range1 As GH_IndexRange) As GH_IndexRange
      Dim i0 As Integer = Math.Max(range0.Index0, range1.Index0)
      Dim i1 As Integer = Math.Min(range0.Index1, range1.Index1)
      ' Fields are set directly because the constructor would swap a reversed result. Example: 0-3
      ' with 5-8 gives 5 to 3, which is invalid.
      Dim res As New GH_IndexRange()
      res.m_i0 = i0
      res.m_i1 = i1
      Return res
    End Function

    ''' <summary>
    ''' Splits a range into two (or fewer) subranges.
    ''' Only valid subranges are returned.
    ''' This method will always return 0, 1 or 2.
    ''' </summary>
    ''' <param name="range">The range to split.</param>
    ''' <param name="splitter">The range to make internal cuts with.</param>
    ''' <param name="result0">The first chunk of the range (may be invalid).</param>
    ''' <param name="result1">The second chunk of the range (may be invalid).</param>
    ''' <returns>The total number of chunks in the range. (Either 0, 1 or 2.)</returns>
    Public Shared Function Split(ByVal range As GH_IndexRange, ByVal splitter As GH_IndexRange, _
                                 ByRef result0 As GH_IndexRange, ByRef result1 As GH_IndexRange) As Integer

      result0 = GH_IndexRange.InvalidRange
      result1 = GH_IndexRange.InvalidRange

      Dim count As Integer = 0

      ' A range fully covered by the splitter yields no chunks.
      If splitter.Contains(range) Then
        Return (count)
      End If

      Dim i0 As Integer
      Dim i1 As Integer

      'Create first result range.
      i0 = range.Index0
      ' The splitter's end indices stay inside the chunks. Example: 0-10 split by 3-5 gives 0-3
      ' and 5-10 (count 2). Split by 12-15 gives 0-10 plus the invalid 12 to 10 (count 1).
      i1 = Math.Min(range.Index1, splitter.Index0)
      result0.m_i0 = i0
      result0.m_i1 = i1
      If result0.IsValid Then count += 1

      'Create second result range.
      i0 = Math.Max(range.Index0, splitter.Index1)
      i1 = range.Index1
      result1.m_i0 = i0
      result1.m_i1 = i1
      If result1.IsValid Then count += 1


      Return (count)

    End Function

    ''' <summary>
    ''' Gets an invalid index range.
    ''' </summary>
    Public Shared ReadOnly Property InvalidRange() As GH_IndexRange
      Get
        Dim bad As New GH_IndexRange()
        ' Start is one above end, so IsValid is False and Length is -1.
        bad.m_i0 = Integer.MinValue + 1
        bad.m_i1 = Integer.MinValue
        Return bad
      End Get
    End Property

    ''' <summary>
    ''' Gets the starting index for this range.
    ''' </summary>
    Public ReadOnly Property Index0() As Integer
      Get
        Return (m_i0)
      End Get
    End Property

    ''' <summary>
    ''' Gets the end index for this range.
    ''' </summary>
    Public ReadOnly Property Index1() As Integer
      Get
        Return (m_i1)
      End Get
    End Property

    ''' <summary>
    ''' Gets the length of this range.
    ''' </summary>
    Public ReadOnly Property Length() As Integer
      Get
        ' A single-index range has Length 0, and an invalid range has a negative Length.
        Return (m_i1 - m_i0)
      End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether this range is singular.
    ''' </summary>
    Public ReadOnly Property IsSingular() As Boolean
      Get
        Return (m_i0 = m_i1)
      End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether this range valid.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
      Get
        Return (Index0 <= Index1)
      End Get
    End Property

    ''' <summary>
    ''' Determines whether this range intersects with another range.
    ''' </summary>
    ''' <param name="range">The range to intersect with.</param>
    ''' <returns>True if the ranges intersect, False otherwise.</returns>
    Public Function IntersectsWith(ByVal range As GH_IndexRange) As Boolean
      If Me.Index0 > range.Index1 Then Return False
      If Me.Index1 < range.Index0 Then Return False
      Return (True)
    End Function

    ''' <summary>
    ''' Test whether this range is next to, but does not intersect with another range.
    ''' </summary>
    ''' <param name="range">The range to test.</param>
    ''' <returns>True if this range is not intersecting, but still adjacent to <paramref name="range"/>.</returns>
    Public Function AdjacentTo(ByVal range As GH_IndexRange) As Boolean
      ' True only when the ranges touch without sharing an index, e.g. 4-6 next to 7-9.
      If Me.Index0 = range.Index1 + 1 Then Return True
      If Me.Index1 = range.Index0 - 1 Then Return True
      Return (False)
    End Function

    ''' <summary>
    ''' Determines whether this range contains the entirety of another range.
    ''' </summary>
    ''' <param name="range">Another range.</param>
    ''' <returns>True if this range contains <paramref name="range"/>, False if not.</returns>
    Public Function Contains(ByVal range As GH_IndexRange) As Boolean
      If range.Index0 < Me.Index0 Then Return False
      If range.Index1 > Me.Index1 Then Return False
      Return (True)
    End Function

    ''' <summary>
    ''' Determines whether this range contains a certain index.
    ''' </summary>
    ''' <param name="index">An index to test.</param>
    ''' <returns>True if <paramref name="index"/> is contained in this range.</returns>
    Public Function Contains(ByVal index As Integer) As Boolean
      If index < Me.Index0 Then Return False
      If index > Me.Index1 Then Return False
      Return (True)
    End Function

    ''' <summary>
    ''' Gets a textual description of this indexrange.
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
      If Index0 = Integer.MaxValue AndAlso Index1 = Integer.MaxValue Then
        Return ("MaxValue")
      End If

      Dim s0 As String = If(Index0 = Integer.MaxValue, "Max", m_i0.ToString())
      Dim s1 As String = If(Index1 = Integer.MaxValue, "Max", m_i1.ToString())
      Return (s0 & " to " & s1)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetInt32("i0", Index0)
      writer.SetInt32("i1", Index1)
      Return (True)
    End Function

    <EditorBrowsable(EditorBrowsableState.Never)> _
    Public Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      ' Read values are stored as read, without being reordered or checked for negatives.
      If reader.TryGetInt32("i0", m_i0) = False Then Return False
      If reader.TryGetInt32("i1", m_i1) = False Then Return False
      Return (True)
    End Function

  End Structure

End Namespace
