' Stores a data tree: a sorted map from EH_Path keys to lists of items, one branch list per path.
' Branches are kept in the order EH_Path sorts, so branch indices, Paths, Branches, the flat item
' index and enumeration all follow that order, and adding a path can shift the index of later
' branches. Accessors hand out the live branch lists rather than copies, so edits through them
' change the tree. Items can be reached by path, by branch index or by one flat index across all
' branches. The nested enumerator walks them in that same flat order.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Data

#Region "EH_Structure"

  Public Class EH_Structure(Of T As IEH_Goo)
    Implements IEH_Structure
    Implements System.Collections.IEnumerable
    Implements System.Collections.Generic.IEnumerable(Of T)

#Region "members"
    ''' <summary>
    ''' Keys are unique. Branch lists may be empty and may hold null items.
    ''' </summary>
    Private m_data As New SortedList(Of EH_Path, List(Of T))
#End Region


#Region "construction and duplication"
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Copies the tree path by path into new EH_Path keys and new lists sized to the source
    ''' branches. A shallow copy shares the item references. A deep copy calls Duplicate on each
    ''' item, so every item must be non-null there. A null or empty source gives an empty tree.
    ''' </summary>
    Public Sub New(Other As EH_Structure(Of T), bShallowCopy As Boolean)
      If Other Is Nothing Then Return
      If Other.m_data.Count = 0 Then Return

      Dim path As EH_Path
      Dim list As List(Of T)

      For i As Integer = 0 To Other.m_data.Count - 1
        path = New EH_Path(Other.m_data.Keys(i))
        list = New List(Of T)(Other.m_data.Values(i).Count)

        If bShallowCopy Then
          list.AddRange(Other.m_data.Values(i))

        Else
          Dim data_ As T
          For Each data_ In Other.m_data.Values(i)
            list.Add(DirectCast(data_.Duplicate(), T))
          Next

        End If

        m_data.Add(path, list)

      Next

    End Sub

    Public Function Duplicate() As EH_Structure(Of T)
      Return New EH_Structure(Of T)(Me, False)
    End Function

    Public Function ShallowDuplicate() As EH_Structure(Of T)
      Return New EH_Structure(Of T)(Me, True)
    End Function

#End Region

#Region "properties and accessors"

    Public ReadOnly Property IsEmpty() As Boolean
      Get
        Return (m_data.Count = 0)
      End Get
    End Property

    Public ReadOnly Property PathCount() As Integer
      Get
        Return m_data.Count
      End Get
    End Property

    ''' <summary>
    ''' Counts by summing every branch, so the cost grows with the number of paths.
    ''' </summary>
    Public ReadOnly Property DataCount() As Integer
      Get
        Dim int As Integer = 0
        For branchdex As Integer = 0 To m_data.Count - 1
          int += m_data.Values(branchdex).Count
        Next
        Return int
      End Get
    End Property

    ''' <summary>
    ''' This is the sorted map's own key list, in sort order; index i here matches Branches(i).
    ''' </summary>
    Public ReadOnly Property Paths() As System.Collections.Generic.IList(Of EH_Path) Implements IEH_Structure.Paths
      Get
        Return m_data.Keys
      End Get
    End Property
    ''' <summary>
    ''' These are the live branch lists in path order, so adding or removing items in them edits
    ''' this tree.
    ''' </summary>
    Public ReadOnly Property Branches() As IList(Of List(Of T))
      Get
        Return m_data.Values
      End Get
    End Property

    'IEH_Structure stuff.
    Public ReadOnly Property StructureProxy() As System.Collections.Generic.IList(Of System.Collections.IList) Implements IEH_Structure.StructureProxy
      Get
        ' Each entry is the branch list itself cast to IList, not a copy.
        Dim proxy As New List(Of System.Collections.IList)(PathCount)
        If (m_data Is Nothing) Then Return proxy
        If (m_data.Count = 0) Then Return proxy

        For branchdex As Integer = 0 To m_data.Count - 1
          proxy.Add(DirectCast(m_data.Values(branchdex), System.Collections.IList))
        Next

        Return proxy
      End Get
    End Property


    Public ReadOnly Property TopologyDescription() As String Implements IEH_Structure.TopologyDescription
      Get
        If (m_data Is Nothing) Then Return "null structure"
        If (m_data.Count = 0) Then Return "empty structure"

        ' Example: two paths holding 3 and 0 items give a header with Paths = 2, then one line per
        ' path with N = 3 and N = 0, all joined by line feeds.
        Dim parts As New List(Of String)
        parts.Add(String.Format("Structure (Paths = {0})", PathCount))

        For branchdex As Integer = 0 To m_data.Count - 1
          parts.Add(String.Format("{0} (N = {1})", m_data.Keys(branchdex).ToString, m_data.Values(branchdex).Count))
        Next

        Return String.Join(ASSERT_Util.lf, parts.ToArray())
      End Get
    End Property
    Public Overrides Function ToString() As String
      If (m_data Is Nothing) Then Return "null structure"
      If (m_data.Count = 0) Then Return "empty structure"

      Dim parts As New List(Of String)
      ' Lists only the branch sizes. Example: counts 3, 0 and 5 give structure {3;0;5}.
      For Each branch As List(Of T) In m_data.Values
        parts.Add(branch.Count.ToString())
      Next

      Return String.Format("structure {{{0}}}", String.Join(";", parts.ToArray()))
    End Function


#End Region

#Region "indexing and data access"

    'Interface.
    Public Function PathExists(ByVal path As EH_Path) As Boolean
      Return m_data.ContainsKey(path)
    End Function

    'Shortcuts to guarantee existence of a path.
    Public Function EnsurePath(ByVal ParamArray path() As Integer) As List(Of T)
      Return EnsurePath(New EH_Path(path))
    End Function
    ''' <summary>
    ''' Returns the existing branch, or adds an empty one under this path, so callers can always add
    ''' to the result.
    ''' </summary>
    Public Function EnsurePath(ByVal path As EH_Path) As List(Of T)
      If m_data.ContainsKey(path) Then Return m_data.Item(path)
      Dim list As New List(Of T)
      m_data.Add(path, list)
      Return list
    End Function

    'Remove things from the structure.
    Public Sub RemovePath(ByVal path As EH_Path)
      m_data.Remove(path)
    End Sub

    ''' <summary>
    ''' Removes only the first match. It searches branches in path order and stops at the first
    ''' branch that contains the item, using the list's default equality.
    ''' </summary>
    Public Sub RemoveData(ByVal data As T)
      For branchdex As Integer = 0 To m_data.Count - 1
        If (m_data.Values(branchdex).Contains(data)) Then
          m_data.Values(branchdex).Remove(data)
          Return
        End If
      Next
    End Sub

    'Read only access to paths.
    Public ReadOnly Property Path(ByVal index As Integer) As EH_Path
      Get
        Return m_data.Keys(index)
      End Get
    End Property

    'Generic means for access to data 'directly'.
    Public ReadOnly Property Branch(ByVal path As EH_Path) As System.Collections.IList Implements IEH_Structure.Branch
      Get
        Return DataList(path)
      End Get
    End Property
    Public ReadOnly Property Branch(ByVal index As Integer) As System.Collections.IList Implements IEH_Structure.Branch
      Get
        Return DataList(index)
      End Get
    End Property

    Default Public ReadOnly Property DataList(ByVal index As Integer) As List(Of T)
      Get
        Return m_data.Values(index)
      End Get
    End Property
    ''' <summary>
    ''' Returns Nothing for a missing path, while DataItem(path, index) throws from the sorted map
    ''' instead.
    ''' </summary>
    Default Public ReadOnly Property DataList(ByVal path As EH_Path) As List(Of T)
      Get
        If (Not m_data.ContainsKey(path)) Then Return Nothing
        Return m_data.Item(path)
      End Get
    End Property

    'Some cool functions made possible by the Structure Topology.
    Public ReadOnly Property DataItem(ByVal path As EH_Path, ByVal index As Integer) As T
      Get
        Return m_data.Item(path).Item(index)
      End Get
    End Property
    ''' <summary>
    ''' Treats the tree as one flat list in path order. g holds the flat index of the last item in
    ''' the branches already passed, starting at -1. Example: branch sizes 2, 0 and 3 with index 3.
    ''' The first branch moves g to 1, the empty one leaves it, and the third covers 2 to 4, so
    ''' runner = 3 - 2 = 1 and its second item is returned.
    ''' </summary>
    Public ReadOnly Property DataItem(ByVal index As Integer) As T
      Get
        If (PathCount = 0) Then Throw New IndexOutOfRangeException("The tree is empty and has no valid indices")

        If (index < 0) Then Throw New IndexOutOfRangeException("Index cannot be smaller than zero")
        ' Index zero is the first item of the first non-empty branch, nulls included.
        If (index = 0) Then Return FirstItem(False)
        Dim g, runner, count_branch As Integer

        g = -1
        For branchdex As Integer = 0 To PathCount - 1
          count_branch = Branches.Item(branchdex).Count

          'The index is outside the current path.
          If (g + count_branch < index) Then
            g += count_branch
            Continue For
          End If

          'The index sits in the current path.
          runner = index - (g + 1)
          Return Branches.Item(branchdex).Item(runner)

        Next

        'This code should never be reached.
        Throw New IndexOutOfRangeException("Index too large for the size of the collection")
      End Get
    End Property

    ''' <summary>
    ''' Scans branches in path order and returns the first item, skipping nulls when filter_nulls is
    ''' set. An empty tree, or one holding only nulls while filtering, gives Nothing.
    ''' </summary>
    Public ReadOnly Property FirstItem(filter_nulls As Boolean) As T
      Get
        If PathCount = 0 Then Return CType(Nothing, T)

        For Each path As List(Of T) In m_data.Values
          If (path.Count = 0) Then Continue For
          For Each item As T In path
            If filter_nulls AndAlso item Is Nothing Then Continue For
            Return item
          Next
        Next

        Return CType(Nothing, T)
      End Get
    End Property

    ''' <summary>
    ''' Mirrors FirstItem, scanning backwards from the last branch and its last item.
    ''' </summary>
    Public ReadOnly Property LastItem(filter_nulls As Boolean) As T
      Get
        If PathCount = 0 Then Return CType(Nothing, T)

        For i As Integer = m_data.Count - 1 To 0 Step -1
          Dim path As List(Of T) = m_data.Values(i)
          If (path.Count = 0) Then Continue For

          For j As Integer = path.Count - 1 To 0 Step -1
            If filter_nulls AndAlso path.Item(j) Is Nothing Then Continue For
            Return path.Item(j)
          Next

        Next

        Return CType(Nothing, T)
      End Get
    End Property

    'Insertions.
    Public Sub Append(ByVal data As T)
      ' With no paths, the item goes to a new path 0. Otherwise it goes to the last branch in sort
      ' order, which need not be the branch created most recently.
      If PathCount = 0 Then
        EnsurePath(New EH_Path(0)).Add(data)
      Else
        m_data.Values(PathCount - 1).Add(data)
      End If
    End Sub
    Public Sub Append(ByVal data As T, ByVal path As EH_Path)
      EnsurePath(path).Add(data)
    End Sub

    Public Sub AppendRange(ByVal data As IEnumerable(Of T))
      If PathCount = 0 Then
        EnsurePath(New EH_Path(0)).AddRange(data)
      Else
        m_data.Values(PathCount - 1).AddRange(data)
      End If
    End Sub
    Public Sub AppendRange(ByVal data As IEnumerable(Of T), ByVal path As EH_Path)
      EnsurePath(path).AddRange(data)
    End Sub

    ''' <summary>
    ''' A missing path is created first. An index inside the branch replaces the item there instead
    ''' of shifting. Past the end, the branch is padded with Nothing up to index and that slot is
    ''' then set. Example: a branch of 2 with index 4 gets nulls at 2, 3 and 4, then item 4 becomes
    ''' data, leaving a count of 5.
    ''' </summary>
    Public Sub Insert(ByVal data As T, _
                       ByVal path As EH_Path, _
                       ByVal index As Integer)

      Dim curr_list As List(Of T)
      curr_list = EnsurePath(path)

      If (index = curr_list.Count) Then
        curr_list.Add(data)
        Return
      End If

      If (index < curr_list.Count) Then
        curr_list.Item(index) = data
        Return
      End If

      If (index > curr_list.Count) Then

        For i As Integer = curr_list.Count To index
          curr_list.Add(Nothing)
        Next

        curr_list.Item(index) = data
        Return
      End If


    End Sub

#End Region

#Region "clearing, trimming, capacity"

    ''' <summary>
    ''' Appends each of other's branches to the branch with the same path, creating missing paths.
    ''' Existing items stay first, and the merged items are the same references, not duplicates.
    ''' </summary>
    Public Sub MergeStructure(ByVal other As EH_Structure(Of T))
      For branchdex As Integer = 0 To other.PathCount - 1
        Me.AppendRange(other.Branches(branchdex), other.Paths(branchdex))
      Next
    End Sub
    Public Sub Clear()
      m_data.Clear()
    End Sub
    ''' <summary>
    ''' Keeps every path but empties its branch, unlike Clear, which drops the paths too.
    ''' </summary>
    Public Sub ClearData()
      For Each branch As List(Of T) In m_data.Values
        branch.Clear()
      Next
    End Sub
    Public Sub TrimExcess()
      For Each lst As List(Of T) In m_data.Values
        lst.TrimExcess()
      Next
      m_data.TrimExcess()
    End Sub
    ''' <summary>
    ''' Only raises capacities; a branch that is already larger keeps its capacity.
    ''' </summary>
    Public Sub EnsureCapacity(ByVal capacity As Integer)
      For Each lst As List(Of T) In Branches
        If (lst.Capacity < capacity) Then lst.Capacity = capacity
      Next
    End Sub

#End Region

#Region "VP stuff"

    ''' <summary>
    ''' Replaces one branch with one child path per item: the path extended by the item's index,
    ''' each child holding that single item. Example: [a, null, b] with clear_single_nulls set
    ''' becomes three children holding [a], [] and [b]. The middle child is still created because
    ''' EnsurePath runs before the null test. A child path that already exists gets the item
    ''' appended. A missing path does nothing, and an empty branch is just removed.
    ''' </summary>
    Public Sub ExtrudePath(ByVal path As EH_Path, ByVal clear_single_nulls As Boolean)
      If Not PathExists(path) Then Return
      Dim lst As List(Of T) = Me.DataList(path)
      If (lst Is Nothing OrElse lst.Count = 0) Then
        RemovePath(path)
        Return
      End If
      Dim path_parts As EH_Path

      'Append the new paths.
      Dim element As Integer
      For j As Integer = 0 To lst.Count - 1
        path_parts = path.AppendElement(j)

        element = j
        Dim work_list As List(Of T) = EnsurePath(path_parts)
        If (clear_single_nulls AndAlso lst.Item(element) Is Nothing) Then Continue For
        work_list.Add(lst.Item(element))

      Next

      'Remove the original path.
      RemovePath(path)
    End Sub

    ''' <summary>
    ''' Collects every item in path order into one branch under flat_path, which is path 0 by
    ''' default, and drops all other paths.
    ''' </summary>
    Public Sub Flatten(Optional ByVal flat_path As EH_Path = Nothing)
      If (flat_path Is Nothing) Then flat_path = New EH_Path(0)

      Dim result As New List(Of T)
      For Each lst As List(Of T) In m_data.Values
        result.AddRange(lst)
      Next

      Me.Clear()
      m_data.Add(flat_path, result)
    End Sub

    ''' <summary>
    ''' Returns a new list of all items in path order, sized up front to DataCount, and leaves the
    ''' tree unchanged.
    ''' </summary>
    Public Function FlattenData() As List(Of T)
      Dim lst As New List(Of T)(DataCount)

      For Each branch As List(Of T) In m_data.Values
        lst.AddRange(branch)
      Next

      Return lst
    End Function

#End Region

#Region "structure enumerator"

    Public Function GetEnumerator_Generic() As System.Collections.Generic.IEnumerator(Of T) Implements System.Collections.Generic.IEnumerable(Of T).GetEnumerator
      Dim dse = New EH_DataStructureEnumerator(Of T)(Me)
      Return DirectCast(dse, System.Collections.Generic.IEnumerator(Of T))
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
      Dim dse = New EH_DataStructureEnumerator(Of T)(Me)
      Return DirectCast(dse, System.Collections.IEnumerator)
    End Function

    ''' <summary>
    ''' Walks all items in flat path order, skipping empty branches. It reads the target's map on
    ''' each step rather than taking a snapshot. Returned through the interfaces it is boxed, so the
    ''' position lives in the caller's boxed copy.
    ''' </summary>
    Public Structure EH_DataStructureEnumerator(Of Q As IEH_Goo)
      Implements System.Collections.Generic.IEnumerator(Of Q)
      Implements System.IDisposable

#Region "members"
      Private m_target As EH_Structure(Of Q)
      Private m_branch, m_item As Integer
      Private m_current As Q
      Private b_disposed As Boolean
#End Region

#Region "constructor and IEnumerator stuff"
      Public Sub New(target As EH_Structure(Of Q))
        Me.m_target = target
        Me.Reset()
        Me.b_disposed = False
      End Sub

      Public ReadOnly Property Current As Object Implements System.Collections.IEnumerator.Current
        Get
          Return m_current
        End Get
      End Property

      Private ReadOnly Property Current_Generic As Q Implements System.Collections.Generic.IEnumerator(Of Q).Current
        Get
          Return m_current
        End Get
      End Property

      ''' <summary>
      ''' m_item is the position in the current branch. When it is at or past that branch's last
      ''' index, the loop moves on to the next branch with items and takes its item 0. After Reset
      ''' m_item is -1, so an empty first branch meets -1 &gt;= -1 and is skipped the same way.
      ''' Example: sizes 2, 0 and 1 yield items 0 and 1 of the first branch, skip the second, then
      ''' yield the third's item 0 before returning False.
      ''' </summary>
      Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        If (Me.m_branch >= Me.m_target.m_data.Count) Then
          m_current = Nothing
          Return False
        End If

        If (Me.m_item >= Me.m_target.m_data.Values(m_branch).Count - 1) Then
          Do
            Me.m_branch += 1
            Me.m_item = 0
            If (Me.m_branch >= Me.m_target.m_data.Count) Then
              m_current = Nothing
              Return False
            End If
          Loop While (Me.m_target.m_data.Values(m_branch).Count = 0)

          m_current = Me.m_target.m_data.Values(m_branch).Item(m_item)
          Return True
        End If

        Me.m_item += 1
        m_current = Me.m_target.m_data.Values(m_branch).Item(m_item)
        Return True
      End Function

      ''' <summary>
      ''' Positions before the first item, so the next MoveNext lands on item 0 of branch 0, or on
      ''' the first non-empty branch after it.
      ''' </summary>
      Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        Me.m_branch = 0
        Me.m_item = -1
        m_current = Nothing
      End Sub

#End Region

#Region "IDisposable stuff"
      Public Sub Dispose() Implements System.IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
      End Sub
      ''' <summary>
      ''' Drops the references to the tree and the current item. The flag is set even on repeated
      ''' calls.
      ''' </summary>
      Private Sub Dispose(disposing As Boolean)
        If Not Me.b_disposed Then
          If disposing Then
            Me.m_target = Nothing
            m_current = Nothing
          End If
        End If
        Me.b_disposed = True
      End Sub
      Public ReadOnly Property Disposed() As Boolean
        Get
          Return Me.b_disposed
        End Get
      End Property
#End Region

    End Structure

#End Region
  End Class

#End Region

End Namespace
