' Computes a shifted path and item index from a fixed per-element path shift and an item shift, to
' find a related item in a data tree. ParseString and ToString convert the offset to and from text
' in the "{0;-1}(+1)" form. The simpler OffsetPath adds the shifts to a path and index without
' looking at any tree. The tree-aware OffsetPath can wrap path elements within the values the tree
' actually holds, and can wrap the item index within the target branch. The two wrap flags are
' read only by the tree-aware overload.
Namespace Grasshopper.Kernel.Data
  ''' <summary>
  ''' Path and Index Offset matching rule. Parsing syntax: "{0;-1}(+1)".
  ''' </summary>
  Public Class GH_PathOffset

#Region "Private fields"
    ''' <summary>
    ''' Holds one shift per path element; both OffsetPath overloads return False for a path whose
    ''' length differs from this count.
    ''' </summary>
    Private m_path_shift As List(Of Integer) = New List(Of Integer)
    Private m_item_shift As Integer
    Private m_path_wrap As Boolean = False
    Private m_item_wrap As Boolean = False
#End Region


#Region "Constructors"
    Public Sub New()
    End Sub
    Public Sub New(ByVal pathShift As IEnumerable(Of Integer))
      m_path_shift.AddRange(pathShift)
    End Sub
    Public Sub New(ByVal pathShift As IEnumerable(Of Integer), ByVal itemShift As Integer)
      m_path_shift.AddRange(pathShift)
      m_item_shift = itemShift
    End Sub
    Public Sub New(ByVal pathShift As IEnumerable(Of Integer), ByVal itemShift As Integer, ByVal pathWrap As Boolean, ByVal itemWrap As Boolean)
      m_path_shift.AddRange(pathShift)
      m_item_shift = itemShift
      m_path_wrap = pathWrap
      m_item_wrap = itemWrap
    End Sub
#End Region

#Region "Properties"
    Public Property ItemOffset() As Integer
      Get
        Return m_item_shift
      End Get
      Set(ByVal Value As Integer)
        m_item_shift = Value
      End Set
    End Property
    ''' <summary>
    ''' Returns the list itself rather than a copy, so edits made through it change this offset.
    ''' </summary>
    Public ReadOnly Property PathOffset() As List(Of Integer)
      Get
        Return m_path_shift
      End Get
    End Property
    Public Property PathWrap() As Boolean
      Get
        Return m_path_wrap
      End Get
      Set(ByVal Value As Boolean)
        m_path_wrap = Value
      End Set
    End Property
    Public Property ItemWrap() As Boolean
      Get
        Return m_item_wrap
      End Get
      Set(ByVal Value As Boolean)
        m_item_wrap = Value
      End Set
    End Property
#End Region

    ''' <summary>
    ''' Writes the path shifts joined by semicolons inside braces and the item shift inside
    ''' parentheses, with a leading plus on positive values: shifts {0,-1} and item 1 give
    ''' "{0;-1}(+1)". Wrap flags are not written.
    ''' </summary>
    Public Overrides Function ToString() As String

      Dim path_shift As String() = New String(m_path_shift.Count - 1) {}
      Dim item_shift As String = OffsetToString(m_item_shift)

      For i As Integer = 0 To m_path_shift.Count - 1
        path_shift(i) = OffsetToString(m_path_shift(i))
      Next

      Return String.Format("{{{0}}}({1})", String.Join(";", path_shift), item_shift)
    End Function
    Private Function OffsetToString(ByVal offset As Integer) As String
      If offset > 0 Then
        Return "+" + offset.ToString
      Else
        Return offset.ToString
      End If
    End Function
    Private Function OffsetDirection() As Integer
      Dim total As Integer = 0
      For Each k As Integer In m_path_shift
        total += k
      Next

      If total > 0 Then
        Return 1
      ElseIf total < 0 Then
        Return -1
      Else
        Return 0
      End If
    End Function
    ''' <summary>
    ''' Returns Nothing if the text cannot be split into path and item parts or if any part fails
    ''' integer conversion; the wrap flags of the result stay False.
    ''' </summary>
    Public Shared Function ParseString(ByVal mask As String) As GH_PathOffset

      Dim path_shift_strings As String() = Nothing
      Dim item_shift_string As String = Nothing
      If Not GH_Path.SplitPathLikeString(mask, path_shift_strings, item_shift_string) Then Return Nothing

      Dim rc As New GH_PathOffset()
      Dim i As Integer
      For Each str As String In path_shift_strings
        If Not GH_Convert.ToInt32_Secondary(str, i) Then Return Nothing
        rc.m_path_shift.Add(i)
      Next

      ' An absent or empty item part leaves the item shift at 0.
      If Not String.IsNullOrEmpty(item_shift_string) Then
        If Not GH_Convert.ToInt32_Secondary(item_shift_string, rc.m_item_shift) Then Return Nothing
      End If

      Return rc
    End Function

    ''' <summary>
    ''' Adds the shifts with no wrapping and no tree check: path {0;2}, index 3, shifts {0;-1} and
    ''' item +1 give {0;1} and 4. The outputs are assigned only when the lengths match.
    ''' </summary>
    Public Function OffsetPath(ByVal path As GH_Path, ByVal index As Integer, ByRef rel_path As GH_Path, ByRef rel_index As Integer) As Boolean

      If path.Length <> m_path_shift.Count Then Return False

      rel_path = New GH_Path(path)
      rel_index = index + m_item_shift

      For q As Integer = 0 To rel_path.Length - 1
        rel_path(q) += m_path_shift(q)
      Next

      Return True
    End Function

    ''' <summary>
    ''' Offset a specific path by this Item/Path offset object.
    ''' </summary>
    ''' <param name="path">Path to offset</param>
    ''' <param name="index">Item in path to offset</param>
    ''' <param name="tree">Tree to use</param>
    ''' <param name="relativePath">Offset path</param>
    ''' <param name="relativeIndex">Offset index</param>
    ''' <returns>True if the path was offset successfully, false otherwise.</returns>
    Public Function OffsetPath(ByVal path As GH_Path, ByVal index As Integer, ByVal tree As Grasshopper.Kernel.Data.IGH_Structure, ByRef relativePath As GH_Path, ByRef relativeIndex As Integer) As Boolean

      ' Outputs start as copies of the inputs, so they hold defined values even when an early
      ' False is returned.
      relativePath = New GH_Path(path)
      relativeIndex = index

      If path.Length <> m_path_shift.Count Then Return False
      If tree.PathCount = 0 Then Return False

      If Not Me.PathWrap Then

        'Just offset the path by calculating everything.
        For i As Integer = 0 To m_path_shift.Count - 1
          relativePath(i) += m_path_shift(i)
        Next

      Else

        'Make a list of all the paths that match the length of this path.
        Dim list As New List(Of GH_Path)
        ' Only paths of the same depth are candidates; if there are none, the scan below finds no
        ' match and the method returns False.
        For Each pth In tree.Paths
          If pth.Length = path.Length Then list.Add(pth)
        Next

        'First, collect the extents of the tree, then offset each path element sequentially.
        For i As Integer = 0 To path.Length - 1

          Dim idx As Integer = path(i)
          Dim min As Integer = Int32.MaxValue
          Dim max As Integer = Int32.MinValue

          'Find min and max values for this position along the path.
          For Each pth In list
            min = Math.Min(min, pth(i))
            max = Math.Max(max, pth(i))
          Next

          'Apply wrapping.
          If Me.m_path_shift(i) <> 0 Then
            ' Steps one unit at a time, jumping from max to min going up, or from min to max going
            ' down. With candidate values 0, 1 and 3, element 3 and shift +1, the value 4 exceeds
            ' max 3, so the element becomes 0. A value inside the range that no candidate uses can
            ' still be landed on; the scan below then returns False.
            If Me.m_path_shift(i) > 0 Then
              For s As Integer = 1 To Me.m_path_shift(i)
                idx += 1
                If idx > max Then idx = min
              Next
            ElseIf Me.m_path_shift(i) < 0 Then
              For s As Integer = -1 To Me.m_path_shift(i) Step -1
                idx -= 1
                If idx < min Then idx = max
              Next
            End If
          End If

          'Scan for an existing path.
          Dim pathFound As Boolean = False
          For Each p In list
            If p(i) = idx Then
              pathFound = True
              Exit For
            End If
          Next

          'Bail if any path is missing.
          If Not pathFound Then Return False

          'Remove invalid paths.
          For x As Integer = list.Count - 1 To 0 Step -1
            If list(x)(i) <> idx Then
              list.RemoveAt(x)
            End If
          Next

          'Commit this path index.
          relativePath(i) = idx

        Next

      End If

      'Check if the path exists.
      If Not tree.PathExists(relativePath) Then Return False
      ' A missing or empty target branch gives False before the index is touched.
      Dim branch As System.Collections.IList = tree.Branch(relativePath)
      If branch Is Nothing Then Return False
      If branch.Count = 0 Then Return False

      'Now that the path has been calculated, offset the index.
      relativeIndex += m_item_shift
      ' An out-of-range index fails unless ItemWrap is set. In that case GH_MathUtil.WrapInteger
      ' maps it using bounds 0 and branch.Count.
      If relativeIndex < 0 OrElse relativeIndex >= branch.Count Then
        If Not m_item_wrap Then Return False
        relativeIndex = GH_MathUtil.WrapInteger(relativeIndex, 0, branch.Count)
      End If

      Return True
    End Function
  End Class

End Namespace
