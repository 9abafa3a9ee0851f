Option Explicit On
Option Strict On

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports System.Text

Namespace Grasshopper.Kernel.Data

  ''' <summary>
  ''' Provides a standard structure implementation for Grasshopper.
  ''' </summary>
  Partial Public Class GH_Structure(Of T As IGH_Goo)
    Implements IGH_Structure
    Implements IEnumerable(Of T)
    Implements GH_IO.GH_ISerializable

#Region "adder"
    ''' <summary>
    ''' Main data collection.
    ''' </summary>
    Private m_data As New SortedList(Of GH_Path, List(Of T))
#End Region

#Region "constructors"
    ''' <summary>
    ''' Initializes a new empty structure.
    ''' </summary>
    Public Sub New()
      ' Create empty structure.
    End Sub

    ''' <summary>
    ''' Initializes a new structure by copying data from another structure.
    ''' </summary>
    ''' <param name="other">Other structure</param>
    ''' <param name="shallowCopy">
    ''' If true, structure is shallow copied; if false, a deep duplicate is 
    ''' performed.
    ''' </param>
    Public Sub New(ByVal other As GH_Structure(Of T), ByVal shallowCopy As Boolean)
      'Copy data...
      If ((other Is Nothing) OrElse (other.m_data.Count = 0)) Then Return

      For p As Integer = 0 To other.m_data.Count - 1

        ' Keys are copied into new GH_Path instances, so the two structures never share path
        ' objects. In a shallow copy, the items themselves are shared.
        Dim pth As New GH_Path(other.m_data.Keys(p))
        Dim lst As New List(Of T)(other.m_data.Values(p).Count)

        If (shallowCopy) Then
          lst.AddRange(other.m_data.Values(p))
        Else
          ' Nothing entries are kept in place so that item indices match the source.
          For Each itm As T In other.m_data.Values(p)
            If (itm Is Nothing) Then
              lst.Add(Nothing)
            Else
              lst.Add(DirectCast(itm.Duplicate(), T))
            End If
          Next
        End If

        m_data.Add(pth, lst)

      Next p
    End Sub

    ''' <summary>
    ''' Duplicates this structure to a new structure.
    ''' </summary>
    ''' <returns>The duplicated structure.</returns>
    Public Function Duplicate() As GH_Structure(Of T)
      Return New GH_Structure(Of T)(Me, False)
    End Function

    ''' <summary>
    ''' Duplicates this structure as a shallow duplicate.
    ''' </summary>
    ''' <returns>Duplicated structure.</returns>
    Public Function ShallowDuplicate() As GH_Structure(Of T)
      Return New GH_Structure(Of T)(Me, True)
    End Function

    ''' <summary>
    ''' Duplicates and casts a structure to a lower class. This fails to make a true
    ''' clone of the original object, but allows
    ''' for casting of structures.
    ''' </summary>
    Public Function DuplicateCast(Of Q As IGH_Goo)(ByVal conversion As ConversionDelegate(Of T, Q)) As GH_Structure(Of Q)
      Dim rc As New GH_Structure(Of Q)

      For p As Integer = 0 To m_data.Count - 1
        Dim pth As New GH_Path(m_data.Keys(p))
        Dim lst As New List(Of T)(m_data.Values(p).Count)
        Dim nlst As New List(Of Q)(m_data.Values(p).Count)

        For Each itm As T In m_data.Values(p)
          Dim nitem As Q = Nothing
          ' Null items stay Nothing and are never passed to the conversion.
          If (itm IsNot Nothing) Then
            nitem = conversion(itm)
          End If
          nlst.Add(nitem)
        Next itm

        rc.m_data.Add(pth, nlst)
      Next p

      Return rc
    End Function

    ''' <summary>
    ''' Defines a conversion from one type to another. Used in Cast.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    Public Delegate Function ConversionDelegate(Of Tfrom As IGH_Goo, Tto As IGH_Goo)(ByVal data As Tfrom) As Tto

#End Region

#Region "properties"
    ''' <summary>
    ''' Gets a value indicating whether this structure contains any paths.
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean Implements IGH_Structure.IsEmpty
      Get
        Return (m_data.Count = 0)
      End Get
    End Property

    ''' <summary>
    ''' Gets the total number of paths in this structure.
    ''' </summary>
    Public ReadOnly Property PathCount As Integer Implements IGH_Structure.PathCount
      Get
        Return m_data.Count
      End Get
    End Property

    ''' <summary>
    ''' Gets the total number of data elements contained by this structure.
    ''' </summary>
    Public ReadOnly Property DataCount As Integer Implements IGH_Structure.DataCount
      Get
        Dim dc As Integer = 0

        For p As Integer = 0 To m_data.Count - 1
          dc += m_data.Values(p).Count
        Next

        Return dc
      End Get
    End Property

    ''' <summary>
    ''' Gets the complete collection of valid paths for this structure.
    ''' </summary>
    ReadOnly Property Paths As IList(Of GH_Path) Implements IGH_Structure.Paths
      Get
        ' This is the live, read-only key view of the sorted list. Its order is path order, and
        ' every index-based accessor uses that order.
        Return m_data.Keys
      End Get
    End Property

    ''' <summary>
    ''' Gets the list of all branches in this structure.
    ''' </summary>
    ReadOnly Property Branches As IList(Of List(Of T))
      Get
        ' The branch lists returned are the ones stored in the structure, so changes to them
        ' change this structure.
        Return m_data.Values
      End Get
    End Property

    ''' <summary>
    ''' Gets the collection of branches in a format to that the non-generic IGH_Structure
    ''' interface functions properly.
    ''' </summary>
    Public ReadOnly Property StructureProxy As IList(Of System.Collections.IList) Implements IGH_Structure.StructureProxy
      Get
        ' The outer list is new, but each entry is the live branch list.
        Dim rc As New List(Of IList)(PathCount)

        If (m_data Is Nothing) Then Return rc
        If (m_data.Count = 0) Then Return rc

        For p As Integer = 0 To m_data.Count - 1
          rc.Add(m_data.Values(p))
        Next p

        Return rc
      End Get
    End Property

    ''' <summary>
    ''' Gets a string that describes the topology of this structure.
    ''' </summary>
    Public ReadOnly Property TopologyDescription As String Implements IGH_Structure.TopologyDescription
      Get
        If m_data Is Nothing Then
          Return "null data"
        End If

        If (m_data.Count = 0) Then
          Return "empty data"
        End If

        Dim buf As New System.Text.StringBuilder

        Select Case PathCount
          Case 0
            buf.AppendLine("Data with no branches")
          Case 1
            buf.AppendLine("Data with 1 branch")
          Case Else
            buf.AppendLine(String.Format("Data with {0} branches", PathCount))
        End Select

        For p As Integer = 0 To m_data.Count - 1
          buf.AppendLine(String.Format("{0}  N = {1}", m_data.Keys(p).ToString(), m_data.Values(p).Count))
        Next

        Return buf.ToString()
      End Get
    End Property

#End Region

#Region "object overrides"
    ''' <summary>
    ''' Returns a string populated with the values in each branch.
    ''' </summary>
    Public Overrides Function ToString() As String
      If (m_data Is Nothing) Then Return "null structure"
      If (m_data.Count = 0) Then Return "empty structure"

      Dim lst As New List(Of String)
      For Each vals As List(Of T) In m_data.Values
        lst.Add(vals.Count.ToString())
      Next

      ' The doubled braces are literal braces. Branches of 3, 0 and 2 items give "structure
      ' {3;0;2}".
      Return String.Format("structure {{{0}}}", String.Join(";", lst.ToArray()))
    End Function
#End Region

#Region "query"
    ''' <summary>
    ''' Test if a path is valid.
    ''' </summary>
    Public Function PathExists(ByVal path As GH_Path) As Boolean Implements IGH_Structure.PathExists
      Return (m_data.ContainsKey(path))
    End Function

    ''' <summary>
    ''' Performs a path lookup. If the path is specified, both idx0 and
    ''' idx1 will equal the path index. If the path is not specified, then idx0
    ''' will contain the index of the first path smaller than the specified
    ''' path and idx1 will contain the index of the first path larger than
    ''' the specified path. (idx0 &lt;= idx1)
    ''' </summary>
    ''' <param name="path">Path to look for</param>
    ''' <param name="idx0">Result of the operation.</param>
    ''' <param name="idx1">Result of the operation.</param>
    Public Sub PathIndex(ByVal path As GH_Path, ByRef idx0 As Integer, ByRef idx1 As Integer) Implements IGH_Structure.PathIndex
      Dim idx As Integer = m_data.IndexOfKey(path)
      If (idx >= 0) Then
        idx0 = idx
        idx1 = idx
        Return
      End If

      'path does not exist
      For i As Integer = 0 To m_data.Count - 1
        ' This is a linear scan in sorted key order, so the first larger key marks the insertion
        ' point.
        If (m_data.Keys(i) > path) Then
          'We found the first path larger than the one we are
          'looking for.
          idx0 = i - 1
          ' idx0 is -1 when the path is smaller than every existing path, so idx0 is always idx1 -
          ' 1 here.
          idx1 = i
          Return
        End If
      Next i

      'path is larger than any other path in the collection
      idx0 = (m_data.Count - 1)
      ' idx1 equals Count, one past the last valid index. On an empty structure the result is idx0
      ' = -1, idx1 = 0.
      idx1 = m_data.Count
    End Sub

#End Region

#Region "adding / inserting"
    ''' <summary>
    ''' Makes sure a path is defined and returns the list of data currently attached to it.
    ''' </summary>
    ''' <param name="path">Path to define.</param>
    ''' <returns>Data list in this structure.</returns>
    Public Function EnsurePath(ByVal ParamArray path() As Integer) As List(Of T)
      Return EnsurePath(New GH_Path(path))
    End Function

    ''' <summary>
    ''' Makes sure a path is defined and returns the list of data currently attached to it.
    ''' </summary>
    ''' <param name="path">Path to define.</param>
    ''' <returns>Data list in this structure.</returns>
    Public Function EnsurePath(ByVal path As GH_Path) As List(Of T)
      'Zero length paths are not allowed.
      If (path.Length = 0) Then
        ' A zero-length path is replaced by {0} after the assert rather than rejected.
        Tracing.Assert(New Guid("{409F1A4D-FF27-4207-A931-6F491783BB6A}"), "Paths must have at least one element.")
        path = New GH_Path(0)
      End If

      'If the path exists already, return its associated list.
      If m_data.ContainsKey(path) Then Return m_data(path)

      'If the path does not exist, add it and use the associated list.
      Dim lst As New List(Of T)
      ' The returned list is the stored branch, so adding to it fills the structure directly.
      m_data.Add(path, lst)

      Return lst
    End Function

    ''' <summary>
    ''' Removes an entire branch from the data set.
    ''' </summary>
    ''' <param name="path">Path of the branch to remove.</param>
    Public Sub RemovePath(ByVal path As GH_Path) Implements IGH_Structure.RemovePath
      m_data.Remove(path)
    End Sub

    Public Sub RemoveData(ByVal data As T)
      For p As Integer = 0 To m_data.Count - 1
        ' Only the first occurrence in the first branch that contains it is removed. Equality is
        ' decided by List.Contains.
        If m_data.Values(p).Contains(data) Then
          m_data.Values(p).Remove(data)
          Return
        End If
      Next
    End Sub
#End Region

#Region "Maximums and Minimums"
    ''' <summary>
    ''' Gets the path at the specified index.
    ''' </summary>
    Public ReadOnly Property Path(ByVal index As Integer) As GH_Path Implements IGH_Structure.Path
      Get
        Return m_data.Keys(index)
      End Get
    End Property

    ''' <summary>
    ''' Gets the index of the longest path in the data set.
    ''' </summary>
    Public Function LongestPathIndex() As Integer Implements IGH_Structure.LongestPathIndex
      If (m_data.Count = 0) Then Return (-1)

      Dim rc As Integer = (-1)
      Dim md As Integer = (-1)

      For i As Integer = 0 To m_data.Count - 1
        Dim len As Integer = m_data.Keys(i).Length
        ' With >=, ties return the last path of maximum length. ShortestPathIndex uses < and
        ' returns the first.
        If (len >= md) Then
          md = len
          rc = i
        End If
      Next

      Return rc
    End Function

    ''' <summary>
    ''' Gets the index of the shortest path in the data set.
    ''' </summary>
    Public Function ShortestPathIndex() As Integer Implements IGH_Structure.ShortestPathIndex
      If (m_data.Count = 0) Then Return (-1)

      Dim rc As Integer = (-1)
      Dim md As Integer = (Integer.MaxValue)

      For i As Integer = 0 To m_data.Count - 1
        Dim len As Integer = m_data.Keys(i).Length
        If (len < md) Then
          md = len
          rc = i
        End If
      Next

      Return rc
    End Function
#End Region

#Region "branch access"
    ''' <summary>
    ''' Gets an IList interface to a particular branch.
    ''' Note that this function will never return Nothing.
    ''' </summary>
    ReadOnly Property Branch(ByVal path As GH_Path) As System.Collections.IList Implements IGH_Structure.Branch
      Get
        Return Me.DataList(path)
      End Get
    End Property

    ''' <summary>
    ''' Gets an IList interface to a particular branch.
    ''' </summary>
    ReadOnly Property Branch(ByVal index As Integer) As System.Collections.IList Implements IGH_Structure.Branch
      Get
        Return Me.DataList(index)
      End Get
    End Property

    ''' <summary>
    ''' Gets the index'th data list.
    ''' </summary>
    Public ReadOnly Property DataList(ByVal index As Integer) As List(Of T)
      Get
        Return m_data.Values(index)
      End Get
    End Property

    Public ReadOnly Property DataList(ByVal path As GH_Path) As List(Of T)
      Get
        ' Unlike EnsurePath, an unknown path returns Nothing and does not create a branch.
        If (Not m_data.ContainsKey(path)) Then Return Nothing
        Return m_data(path)
      End Get
    End Property

    ''' <summary>
    ''' Gets an individual data item using a path and index.
    ''' </summary>
    ''' <param name="path">Path of list to look in.</param>
    ''' <param name="index">Index in list.</param>
    ''' <returns>Data element.</returns>
    ''' <exception cref="KeyNotFoundException">If no data exists at the specified path and index.</exception>
    Public ReadOnly Property DataItem(ByVal path As GH_Path, ByVal index As Integer) As T
      Get
        Return m_data(path)(index)
      End Get
    End Property

    ''' <summary>
    ''' Gets an individual data element by global index. Branches are flattened
    ''' and the data element retrieved from the flattened list. Neither the
    ''' structure nor the data is modified in any way.
    ''' </summary>
    ''' <param name="index">Global index.</param>
    ''' <returns>Data element at global index.</returns>
    ''' <exception cref="IndexOutOfRangeException">If index is smaller than zero 
    ''' or larger than the data count.</exception>
    Public ReadOnly Property DataItem(ByVal index As Integer) As T
      Get
        If (PathCount = 0) Then Throw New IndexOutOfRangeException("The tree is empty and has no valid indices")
        If (index < 0) Then Throw New IndexOutOfRangeException("Index cannot be smaller than zero")
        ' Index 0 is the first item of the first non-empty branch, which may be Nothing. Empty
        ' branches add no indices.
        If (index = 0) Then Return Me.FirstItem(False)

        Dim ic As Integer = (-1)
        For p As Integer = 0 To PathCount - 1
          Dim cc As Integer = Me.Branches(p).Count

          ' ic is the global index of the last item in the branches passed so far, which is why it
          ' starts at -1. For branch sizes 3,2 and index 4: after the first branch ic = 2, and the
          ' second branch gives ix = 4 - 3 = 1.
          If ((ic + cc) < index) Then
            ic += cc
            Continue For
          End If

          'We've found the branch containing the required index.
          Dim ix As Integer = index - (ic + 1)
          Return Me.Branches(p)(ix)
        Next p

        Throw New IndexOutOfRangeException("Index too large for the size of the collection")
      End Get
    End Property
#End Region

#Region "first and last"
    ''' <summary>
    ''' Gets the first element in the first populated branch in the set of data
    ''' trees.
    ''' </summary>
    ''' <param name="filter_nulls">
    ''' If True, null items are skipped.
    ''' If False, the first item is returned even if it is the null reference.
    ''' </param>
    ''' <returns>The first element available in this structure.</returns>
    Public Overloads ReadOnly Property FirstItem(Optional ByVal filter_nulls As Boolean = False) As T
      Get
        If (Me.PathCount = 0) Then Return Nothing

        For Each l As List(Of T) In m_data.Values

          If (l.Count = 0) Then Continue For

          For Each d As T In l
            ' With filtering, a tree that holds only nulls also returns Nothing, just like an
            ' empty tree.
            If (filter_nulls) AndAlso (d Is Nothing) Then
              'Do nothing.
            Else
              'Return the first item found.
              Return d
            End If
          Next

        Next

        Return Nothing
      End Get
    End Property

    ''' <summary>
    ''' Gets the last element in the last populated branch in the set of data
    ''' trees.
    ''' </summary>
    Public Overloads ReadOnly Property LastItem(Optional ByVal filter_nulls As Boolean = False) As T
      Get
        If (Me.PathCount = 0) Then Return Nothing

        For p As Integer = m_data.Count - 1 To 0 Step -1
          Dim l As List(Of T) = m_data.Values(p)
          If (l.Count = 0) Then Continue For

          For i As Integer = l.Count - 1 To 0 Step -1
            If (filter_nulls) AndAlso (l(i) Is Nothing) Then
              'Do nothing.
            Else
              'Return the first item found.
              Return l(i)
            End If
          Next
        Next

        Return Nothing
      End Get
    End Property
#End Region

#Region "appending"
    Public Sub Append(ByVal data As T)
      If PathCount = 0 Then
        EnsurePath(New GH_Path(0)).Add(data)
      Else
        ' Without a path, data goes to the branch with the highest sorted path, or to {0} when the
        ' tree is empty.
        m_data.Values(PathCount - 1).Add(data)
      End If
    End Sub

    Public Sub Append(ByVal data As T, ByVal path As GH_Path)
      EnsurePath(path).Add(data)
    End Sub

    Public Sub AppendRange(ByVal data As IEnumerable(Of T))
      If PathCount = 0 Then
        EnsurePath(New GH_Path(0)).AddRange(data)
      Else
        m_data.Values(PathCount - 1).AddRange(data)
      End If
    End Sub

    Public Sub AppendRange(ByVal data As IEnumerable(Of T), ByVal path As GH_Path)
      EnsurePath(path).AddRange(data)
    End Sub

    Public Sub Insert(ByVal data As T, ByVal path As GH_Path, ByVal index As Integer)
      Dim lst As List(Of T) = EnsurePath(path)

      'In this case Insert == Append.
      If index = lst.Count Then
        lst.Add(data)
        Return
      End If

      ' An index inside the list overwrites the item there rather than shifting later items.
      If (index < lst.Count) Then
        'Update existing data
        lst(index) = data
        Return
      End If

      'In this case Insert == Append on steroids. We'll simply fill the list with null references up to
      'the "Insert" index.
      If (index > lst.Count) Then
        ' The bounds are evaluated once. For a list of 2 and index 5, four Nothing entries are
        ' added (positions 2 to 5), and position 5 is then overwritten with data.
        For i As Integer = lst.Count To index
          lst.Add(Nothing)
        Next
        lst(index) = data
        Return
      End If
    End Sub

    ''' <summary>
    ''' Adds the contents of one GH_Structure to the contents of another.
    ''' </summary>
    ''' <param name="other">Structure to add to this one.</param>
    Public Sub MergeStructure(ByVal other As GH_Structure(Of T))
      For br As Integer = 0 To (other.PathCount - 1)
        ' Items are shared with other, not duplicated, and branches with matching paths are
        ' extended.
        AppendRange(other.Branches(br), other.Paths(br))
      Next
    End Sub
#End Region

#Region "Path Editing"
    ''' <summary>
    ''' This method allows for replacing a single path instance with a different
    ''' path instance. Data remains untouched and well-linked.
    ''' </summary>
    ''' <param name="find">Mandatory. The data branch with this path will be moved to a new location.</param>
    ''' <param name="replace">Mandatory. Null path is not allowed. New path is assigned to the data trapped by
    ''' the "find" path.</param>
    Public Sub ReplacePath(ByVal find As GH_Path, ByVal replace As GH_Path) Implements IGH_Structure.ReplacePath
      Dim index As Integer = m_data.IndexOfKey(find)

      If (index >= 0) Then
        Dim lst As List(Of T) = m_data.Values(index)

        ' The branch is removed before EnsurePath so that find = replace gets a fresh list instead
        ' of appending the list to itself. If replace already exists, the data is appended after
        ' its items.
        m_data.RemoveAt(index)
        EnsurePath(replace).AddRange(lst)
      End If
    End Sub

    ''' <summary>
    ''' This method allows for expanding a single data point with for example a single number
    ''' to a list of new branches. Important: This method extracts the data that is currently
    ''' on the passed path and assigns that data to a new path. It is important that the
    ''' current path exists before calling this method.
    ''' </summary>
    ''' <param name="path">The existing branch to expand. This must be a valid path that contains
    ''' the data.</param>
    ''' <param name="element">The element value to append to the path. The old data will be tagged
    ''' onto the i'th sub branch of the original.</param>
    ''' <param name="mode">Expansion mode.</param>
    Public Sub ExpandPath(ByVal path As GH_Path, ByVal element As Integer, ByVal mode As GH_ExpandMode) Implements IGH_Structure.ExpandPath
      If (path Is Nothing) Then Throw New ArgumentNullException("path")
      ' Mode None and an unknown path both leave the structure unchanged without error.
      If (mode = GH_ExpandMode.None) Then Return

      Dim old_index As Integer = m_data.IndexOfKey(path)
      If (old_index < 0) Then Return 'Old path cannot be found

      Dim new_path As GH_Path = path.AppendElement(element)
      Dim new_index As Integer = m_data.IndexOfKey(new_path)

      ' With nothing at new_path, the branch list is moved as is, and no items are copied.
      If (new_index < 0) Then
        'New path does not exist
        Dim rep As List(Of T) = m_data.Values(old_index)
        m_data.RemoveAt(old_index)
        m_data.Add(new_path, rep)
        Return
      End If

      'New path does exist
      Select Case (mode)
        Case GH_ExpandMode.SimpleReplace
          Dim rep As List(Of T) = m_data.Values(old_index)
          ' The higher index is removed first so the lower index still points at the right entry.
          ' Any data already on new_path is discarded.
          m_data.RemoveAt(System.Math.Max(old_index, new_index))
          m_data.RemoveAt(System.Math.Min(old_index, new_index))
          m_data.Add(new_path, rep)

        Case GH_ExpandMode.SimpleAppend
          'Lists must be joined.
          Dim rep As List(Of T) = m_data.Values(old_index)
          ' The new branch is extended before old_index is removed, because RemoveAt shifts the
          ' indices that follow. The old data ends up after the existing items.
          m_data.Values(new_index).AddRange(rep)
          m_data.RemoveAt(old_index)

        ' The recursive call first pushes the occupying branch one level deeper, repeating until a
        ' free path is found. new_path is then empty, so the SimpleReplace call takes the plain
        ' move below.
        Case GH_ExpandMode.Recursive
          'Make sure the new path does not exist.
          ExpandPath(new_path, element, GH_ExpandMode.Recursive)
          ExpandPath(path, element, GH_ExpandMode.SimpleReplace)
          Return
      End Select
    End Sub
#End Region

#Region "iterators"
    ''' <summary>
    ''' Gets an enumerator that iterates over all data items in this structure.
    ''' </summary>
    ''' <param name="skipNulls">If true, null items are skipped.</param>
    Public Function AllData(ByVal skipNulls As Boolean) As IGH_StructureEnumerator Implements IGH_Structure.AllData
      Return New InternalStructureEnumerator(Me, skipNulls)
    End Function

    ''' <summary>
    ''' Optimized enumerator in case the structure is really large and very fractured.
    ''' </summary>
    Private Class InternalStructureEnumerator
      Implements IGH_StructureEnumerator

      Private m_structure As IGH_Structure
      Private m_skipNulls As Boolean

      Friend Sub New(ByVal [structure] As IGH_Structure, ByVal skipNulls As Boolean)
        m_structure = [structure]
        m_skipNulls = skipNulls
      End Sub

      Public Function GetEnumerator() As IEnumerator(Of IGH_Goo) Implements IEnumerable(Of IGH_Goo).GetEnumerator
        ' Each call returns a new enumerator, so AllData can be enumerated more than once.
        Return New GH_GooStructureEnumerator(m_structure, m_skipNulls)
      End Function

      Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return New GH_GooStructureEnumerator(m_structure, m_skipNulls)
      End Function
    End Class

    ''' <summary>
    ''' Retrieves an enumerator that only allows iteration across elements in this 
    ''' structure that are not Nothing.
    ''' </summary>
    ''' <returns>An enumerator object.</returns>
    Public ReadOnly Property NonNulls As IEnumerable(Of T)
      Get
        Return New GH_NonNullEnumerator(Of T)(Me)
      End Get
    End Property


    Private Structure GH_NonNullEnumerator(Of Q As IGH_Goo)
      Implements IEnumerable(Of Q)

      Private m_owner As GH_Structure(Of Q)

      Friend Sub New(ByVal owner As GH_Structure(Of Q))
        m_owner = owner
      End Sub

      Public Function GetEnumerator() As IEnumerator(Of Q) Implements IEnumerable(Of Q).GetEnumerator
        Return New GH_DataStructureEnumerator(Of Q)(m_owner, True)
      End Function

      Public Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return New GH_DataStructureEnumerator(Of Q)(m_owner, True)
      End Function

    End Structure

    Public Function GetEnumerator_Generic() As IEnumerator(Of T)
      Return New GH_DataStructureEnumerator(Of T)(Me, False)
    End Function

    Private Function GetEnumerator_Generic1() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
      Return GetEnumerator_Generic()
    End Function

    Public Function GetEnumerator() As IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
      Return New GH_DataStructureEnumerator(Of T)(Me, False)
    End Function


    Private Structure GH_DataStructureEnumerator(Of Q As IGH_Goo)
      Implements System.Collections.Generic.IEnumerator(Of Q)

      Private m_skipNulls As Boolean
      Private m_structure As GH_Structure(Of Q)

      Private m_pathIndex As Integer
      Private m_itemIndex As Integer
      Private m_current As Q

      Friend Sub New(ByVal target As GH_Structure(Of Q), ByVal skip_nulls As Boolean)
        m_skipNulls = skip_nulls
        m_structure = target
        Reset()
      End Sub

      Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
          Return m_current
        End Get
      End Property

      Private ReadOnly Property Current1() As Q Implements System.Collections.Generic.IEnumerator(Of Q).Current
        Get
          Return m_current
        End Get
      End Property

      Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        Do
          m_current = Nothing

          ' This check also covers an empty structure before Values(0) would be touched.
          If (m_pathIndex >= m_structure.m_data.Count) Then
            Return False
          End If

          m_itemIndex += 1

          ' When a branch is exhausted, the index is reset to 0 and the path index keeps advancing
          ' while 0 >= Count, which skips empty branches.
          If (m_itemIndex >= m_structure.m_data.Values(m_pathIndex).Count) Then
            m_itemIndex = 0

            Do
              m_pathIndex += 1

              If (m_pathIndex >= m_structure.m_data.Count) Then
                Return False
              End If

            Loop While (m_itemIndex >= m_structure.m_data.Values(m_pathIndex).Count)
          End If

          m_current = m_structure.m_data.Values(m_pathIndex)(m_itemIndex)
        Loop While ((m_skipNulls) AndAlso (m_current Is Nothing))

        Return True
      End Function

      Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        m_pathIndex = 0
        m_itemIndex = -1
        m_current = Nothing
      End Sub

#Region "IDisposable implementation"
      Private b_disposed As Boolean
      Public ReadOnly Property Disposed() As Boolean
        Get
          Return b_disposed
        End Get
      End Property

      Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
      End Sub

      Private Sub Dispose(ByVal disposing As Boolean)
        If (b_disposed = False) Then
          If (disposing) Then
            m_structure = Nothing
            m_current = Nothing
          End If
        End If

        b_disposed = True
      End Sub

#End Region
    End Structure

    Private Structure GH_GooStructureEnumerator
      Implements IEnumerator(Of IGH_Goo)

      Private m_skipNulls As Boolean
      Private m_structure As IGH_Structure

      Private m_pathIndex As Integer
      Private m_itemIndex As Integer
      Private m_current As IGH_Goo

      Friend Sub New(ByVal target As IGH_Structure, ByVal skip_nulls As Boolean)
        m_skipNulls = skip_nulls
        m_structure = target
        Reset()
      End Sub

      Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
        Get
          Return m_current
        End Get
      End Property

      Private ReadOnly Property Current1() As IGH_Goo Implements System.Collections.Generic.IEnumerator(Of IGH_Goo).Current
        Get
          Return m_current
        End Get
      End Property

      Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
        m_current = Nothing

        While (m_pathIndex < m_structure.PathCount)

          If (Not Increment()) Then Exit While

          ' Items are read through the non-generic IGH_Structure interface, so this enumerator
          ' works for any structure implementation.
          Dim item As Object = m_structure.Branch(m_pathIndex)(m_itemIndex)
          If Not item Is Nothing Then
            m_current = DirectCast(item, IGH_Goo)
          Else
            m_current = Nothing
          End If

          If ((Not m_skipNulls) OrElse (m_current IsNot Nothing)) Then
            Return True
          End If

        End While

        Return False
      End Function

      Private Function Increment() As Boolean
        m_itemIndex += 1

        If m_itemIndex >= m_structure.Branch(m_pathIndex).Count Then
          m_itemIndex = 0

          'Move path index.
          Do
            m_pathIndex += 1
            If m_pathIndex >= m_structure.PathCount Then Return False
          Loop While (m_itemIndex >= m_structure.Branch(m_pathIndex).Count)

        End If

        Return True
      End Function

      Public Sub Reset() Implements System.Collections.IEnumerator.Reset
        m_pathIndex = 0
        m_itemIndex = -1
        m_current = Nothing
      End Sub

#Region "IDisposable implementation"
      Private b_disposed As Boolean
      Public ReadOnly Property Disposed() As Boolean
        Get
          Return Me.b_disposed
        End Get
      End Property

      Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
      End Sub

      Private Sub Dispose(ByVal disposing As Boolean)
        If (b_disposed = False) Then
          If (disposing) Then
            m_structure = Nothing
            m_current = Nothing
          End If
        End If

        b_disposed = True
      End Sub
#End Region
    End Structure
#End Region

#Region "expiration"
    ''' <summary>
    ''' Empties the structure.
    ''' </summary>
    Public Sub Clear() Implements IGH_Structure.Clear
      m_data.Clear()
    End Sub

    ''' <summary>
    ''' Empties all branches but leaves them defined.
    ''' </summary>
    Public Sub ClearData() Implements IGH_Structure.ClearData
      For Each l As List(Of T) In m_data.Values
        l.Clear()
      Next
    End Sub

    ''' <summary>
    ''' Trims the excess capacity of all branches and of the branch collection.
    ''' The number of items remains the same.
    ''' </summary>
    Public Sub TrimExcess() Implements IGH_Structure.TrimExcess
      For Each l As List(Of T) In m_data.Values
        l.TrimExcess()
      Next

      m_data.TrimExcess()
    End Sub

    ''' <summary>
    ''' Sets the capacity of all branches in the tree.
    ''' </summary>
    ''' <param name="capacity">Capacity of each branch.</param>
    Public Sub EnsureCapacity(ByVal capacity As Integer) Implements IGH_Structure.EnsureCapacity
      For Each l As List(Of T) In Branches
        ' Capacity only ever grows here, and item counts stay the same.
        If l.Capacity < capacity Then l.Capacity = capacity
      Next
    End Sub

    ''' <summary>
    ''' Reverses the item order in all branches. This operation is 
    ''' done in place.
    ''' </summary>
    Public Sub Reverse() Implements IGH_Structure.Reverse
      For p As Integer = 0 To m_data.Count - 1
        If (m_data.Values(p) IsNot Nothing) Then
          ' Branch order is unchanged. Only the items within each branch are reversed.
          m_data.Values(p).Reverse()
        End If
      Next p
    End Sub
#End Region

#Region "restructure"
    <Obsolete("this method has been replaced by Graft(GH_GraftMode)"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub Graft(ByVal clearSingleNulls As Boolean) Implements IGH_Structure.Graft
      If (clearSingleNulls) Then
        Graft(GH_GraftMode.None)
      Else
        Graft(GH_GraftMode.GraftNullItems)
      End If
    End Sub

    <Obsolete("this method has been replaced by Graft(GH_GraftMode, GH_Path)"), System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)>
    Public Sub Graft(ByVal path As GH_Path, ByVal clearSingleNulls As Boolean) Implements IGH_Structure.Graft
      If clearSingleNulls Then
        Graft(GH_GraftMode.None, path)
      Else
        Graft(GH_GraftMode.GraftNullItems, path)
      End If
    End Sub

    ''' <summary>
    ''' Grafts the structure. This adds one layer of indices to each branch 
    ''' containing their actual index value in the structure.
    ''' </summary>
    Public Sub Graft(ByVal mode As GH_GraftMode) Implements IGH_Structure.Graft
      Dim dest As New SortedList(Of GH_Path, List(Of T))

      'Graft iterators.
      Dim item_graft As Boolean = ((mode And GH_GraftMode.GraftNullItems) = GH_GraftMode.GraftNullItems)
      Dim list_graft As Boolean = ((mode And GH_GraftMode.GraftEmptyLists) = GH_GraftMode.GraftEmptyLists)

      For p As Integer = 0 To m_data.Count - 1
        Dim pth As GH_Path = m_data.Keys(p)
        Dim lst As List(Of T) = m_data.Values(p)

        ' Empty branches vanish unless GraftEmptyLists is set. In that case they become path + {0}
        ' with an empty list.
        If ((lst Is Nothing) OrElse (lst.Count = 0)) Then
          If (list_graft) Then
            pth = pth.AppendElement(0)
            dest.Add(pth, New List(Of T))
          End If

          Continue For
        End If

        'Graft all items.
        For i As Integer = 0 To lst.Count - 1
          Dim itm As T = lst(i)

          ' Skipped nulls still use up their index. [a, Nothing, c] on {0} without GraftNullItems
          ' gives {0;0}:[a] and {0;2}:[c].
          If ((itm IsNot Nothing) OrElse (item_graft)) Then
            'Item needs grafting
            Dim pitm As GH_Path = pth.AppendElement(i)
            Dim indx As Integer = dest.IndexOfKey(pitm)

            If (indx < 0) Then
              'New path in data structure.
              Dim list2 As New List(Of T)(1)
              list2.Add(itm)
              dest.Add(pitm, list2)
            Else
              'Existing path in data structure.
              dest.Values(indx).Add(itm)
            End If
          End If
        Next
      Next

      ' The grafted tree is built in a separate list and swapped in at the end, so the loop never
      ' reads paths it has just created.
      m_data = dest
    End Sub

    ''' <summary>
    ''' Deconstructs a single path in the structure. This action is similar to adding
    ''' a layer of indices to the path (Graft) but it only affects a single path.
    ''' </summary>
    ''' <param name="mode">Graft mode.</param>
    ''' <param name="path">The target path to Graft. This branch will be removed from this structure.</param>
    Public Sub Graft(ByVal mode As GH_GraftMode, ByVal path As GH_Path) Implements IGH_Structure.Graft
      If (PathExists(path) = False) Then Return

      Dim item_graft As Boolean = ((mode And GH_GraftMode.GraftNullItems) = GH_GraftMode.GraftNullItems)
      Dim list_graft As Boolean = ((mode And GH_GraftMode.GraftEmptyLists) = GH_GraftMode.GraftEmptyLists)
      Dim lst As List(Of T) = m_data(path)

      If ((lst Is Nothing) OrElse (lst.Count = 0)) Then
        RemovePath(path)

        If (list_graft) Then
          path = path.AppendElement(0)
          EnsurePath(path)
        End If
      Else
        For i As Integer = 0 To lst.Count - 1
          Dim itm As T = lst(i)

          If ((itm IsNot Nothing) OrElse (item_graft)) Then
            'Item needs grafting
            Dim pitm As GH_Path = path.AppendElement(i)
            ' If the tree already holds a branch at the grafted path, the item is appended to that
            ' branch.
            EnsurePath(pitm).Add(itm)
          End If
        Next

        ' The source branch is removed even when every item was a skipped null.
        RemovePath(path)
      End If
    End Sub

    ''' <summary>
    ''' Flattens the structure.
    ''' </summary>
    ''' <param name="flat_path">Path of the flattened branch. If Nothing, {0} is used.</param>
    Public Sub Flatten(Optional ByVal flat_path As GH_Path = Nothing) Implements IGH_Structure.Flatten
      If (m_data.Count = 0) Then
        Return
      End If

      ' An empty structure stays empty, and no {0} branch is created for it.
      If (flat_path Is Nothing) Then
        flat_path = New GH_Path(0)
      End If

      Dim flat_list As New List(Of T)
      For Each pair As List(Of T) In m_data.Values
        flat_list.AddRange(pair)
      Next

      ' Items keep path-sorted order. Empty branches leave no trace in the result.
      Clear()
      m_data.Add(flat_path, flat_list)
    End Sub

    ''' <summary>
    ''' Flattens the entire tree to a simple list structure.
    ''' </summary>
    Public Function FlattenData() As List(Of T)
      ' The list is pre-sized to the total item count. Items are shared with the tree.
      Dim data As New List(Of T)(DataCount)
      For Each l As List(Of T) In m_data.Values
        data.AddRange(l)
      Next
      Return data
    End Function

    ''' <summary>
    ''' Simplifies this tree.
    ''' </summary>
    Public Sub Simplify(ByVal mode As GH_SimplificationMode) Implements IGH_Structure.Simplify
      If mode = GH_SimplificationMode.None OrElse PathCount < 2 Then Return

      'Get largest path length.
      Dim max_size As Integer = 0
      For p As Integer = 0 To m_data.Count - 1
        max_size = System.Math.Max(max_size, m_data.Keys(p).Length)
      Next

      ' Paths of length one cannot lose an element without becoming empty, so they are left alone.
      If max_size < 2 Then Return

      'Define arrays to contain essentials.
      Const undefined As Integer = -2147483631
      Const notequal As Integer = -2147483629
      ' logic(i) holds the element value that every path scanned so far shares at position i, or
      ' one of the two markers above. trimmable(i) stays True only while all paths agree at
      ' position i.
      Dim logic(max_size - 1) As Integer
      Dim trimmable(max_size - 1) As Boolean
      For i As Integer = 0 To logic.Length - 1
        logic(i) = undefined
        trimmable(i) = True
      Next

      'Scan main collection for trimmable elements.
      For p As Integer = 0 To m_data.Count - 1
        Dim pth As GH_Path = m_data.Keys(p)

        For i As Integer = 0 To logic.Length - 1
          ' A path shorter than max_size has no element here, so this position and every later one
          ' can never be trimmed. For {0;1} and {0;1;2}, position 2 is locked.
          If (i >= pth.Length) Then
            For k As Integer = i To trimmable.Length - 1
              logic(k) = notequal
              trimmable(k) = False
            Next
            Exit For
          End If

          'If element is already not trimmable, no further effort is required.
          If (logic(i) = notequal) Then Continue For

          If (logic(i) = undefined) Then
            logic(i) = pth(i)
          Else
            If (logic(i) <> pth(i)) Then
              logic(i) = notequal
              trimmable(i) = False

              ' In leading mode only an unbroken run of shared leading elements is trimmed. For
              ' {0;0;1} and {0;1;1}, leading mode gives {0;1},{1;1}. Any other mode also drops
              ' position 2 and gives {0},{1}.
              If (mode = GH_SimplificationMode.CollapseLeadingOverlaps) Then
                'Once we encounter a disagreement, we stop trimming everything.
                For k As Integer = i To trimmable.Length - 1
                  logic(k) = notequal
                  trimmable(k) = False
                Next
                Exit For
              End If
            End If
          End If
        Next
      Next

      'Create new paths.
      Dim is_entirely_trimmed As Boolean = False
      Dim new_paths As New List(Of GH_Path)

      For p As Integer = 0 To m_data.Count - 1
        Dim pth As GH_Path = m_data.Keys(p)
        Dim tpth As New GH_Path

        For i As Integer = 0 To pth.Length - 1
          If (Not trimmable(i)) Then tpth = tpth.AppendElement(pth(i))
        Next

        ' This happens when a path is made up only of trimmed positions. For {0;1} and {0;1;2},
        ' positions 0 and 1 are trimmed, so the first path becomes {}.
        If (tpth.Length = 0) Then is_entirely_trimmed = True
        new_paths.Add(tpth)
      Next

      'Make sure the structure does not end up completely empty.
      If is_entirely_trimmed Then
        Dim entry As Integer = (-1)

        ' The first trimmed value of the first path is put back in front of every new path. The
        ' example above then becomes {0},{0;2}, so no branch is left with an empty path.
        For i As Integer = 0 To trimmable.Count - 1
          If Not trimmable(i) Then Continue For
          entry = m_data.Keys(0)(i)
          Exit For
        Next

        ' A negative element value, or no trimmed position at all, falls back to 0.
        If entry < 0 Then entry = 0

        For i As Integer = 0 To new_paths.Count - 1
          new_paths(i) = new_paths(i).PrependElement(entry)
        Next
      End If

      'Rebuild tree.
      Dim new_tree As New SortedList(Of GH_Path, List(Of T))

      ' new_paths(i) was built from m_data.Keys(i), so pairing it with m_data.Values(i) keeps each
      ' branch with its own data. Trimmed positions hold the same value in every path, so distinct
      ' paths stay distinct and Add cannot collide.
      For i As Integer = 0 To new_paths.Count - 1
        new_tree.Add(new_paths(i), m_data.Values(i))
      Next

      'Overwrite existing tree.
      m_data = new_tree
    End Sub

    ''' <summary>
    ''' Returns a string that lists only the values contained in this data dictionary.
    ''' This is useful to communicate the contents of a data collection to the user.
    ''' </summary>
    ''' <param name="includeIndices">If true, item indices will be stated per branch.</param>
    ''' <param name="includePaths">If true, paths will be stated per branch.</param>
    Public Function DataDescription(ByVal includeIndices As Boolean, ByVal includePaths As Boolean) As String Implements IGH_Structure.DataDescription
      Dim buf As New StringBuilder

      For p As Integer = 0 To m_data.Count - 1
        Dim pth As GH_Path = m_data.Keys(p)
        Dim lst As List(Of T) = m_data.Values(p)

        If (includePaths) Then buf.AppendLine(String.Format("    {0}", pth.ToString()))

        ' The width allows for the largest index in the branch. With 120 items, spacing is 5, so
        ' "7. " is padded to "7.   " and "119. " gets no padding.
        Dim spacing As Integer = lst.Count.ToString().Length + 2

        For c As Integer = 0 To lst.Count - 1
          If (lst(c) Is Nothing) Then
            buf.AppendLine(Me.IndexPrefix(includeIndices, c, spacing) & "<null>")
          Else
            Dim str As String = lst(c).ToString()
            If (String.IsNullOrEmpty(str)) Then
              buf.AppendLine(Me.IndexPrefix(includeIndices, c, spacing) & "<empty>")
            Else
              buf.AppendLine(Me.IndexPrefix(includeIndices, c, spacing) & str)
            End If
          End If
        Next

        buf.AppendLine()
      Next

      Return buf.ToString()
    End Function

    Private Function IndexPrefix(ByVal include As Boolean, ByVal idx As Integer, ByVal spacing As Integer) As String
      If (Not include) Then Return String.Empty

      Dim idx_str As String = idx.ToString() & ". "
      Dim pad As Integer = spacing - idx_str.Length
      If (pad > 0) Then idx_str &= New String(CChar(" "), pad)

      Return idx_str
    End Function
#End Region

#Region "data io"
    Private Shared Function FindGooType(ByVal typeFullName As String) As Type
      Return GH_TypeCache.FindGooType(typeFullName)
    End Function

    ''' <summary>
    ''' Serializes this data structure to a stream.
    ''' </summary>
    ''' <param name="writer">Serialization interface.</param>
    ''' <returns>True if successful, false otherwise.</returns>
    Public Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetInt32("Count", m_data.Count)

      ' When T is an interface or abstract, each item's concrete type name is stored so Read can
      ' choose a type to instantiate.
      Dim t_is_sealed As Boolean = GetType(T).IsInterface OrElse GetType(T).IsAbstract
      For i As Integer = 0 To m_data.Count - 1
        Dim w As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("Branch", i)
        Dim pth As GH_Path = m_data.Keys(i)
        Dim lst As List(Of T) = m_data.Values(i)

        w.SetString("Path", pth.ToString())
        w.SetInt32("Count", lst.Count)

        For j As Integer = 0 To lst.Count - 1
          ' Null items write no chunk. Read fills missing item chunks with Nothing, so Count alone
          ' keeps positions intact.
          If (lst(j) IsNot Nothing) Then
            Dim itm As GH_IO.Serialization.GH_IWriter = w.CreateChunk("Item", j)
            If (t_is_sealed) Then
              Dim tname As String = lst(j).GetType.FullName
              itm.SetString("TypeName", tname)
            End If


            Try
              ' An item that fails or throws while writing has its chunk dropped and reads back as
              ' Nothing. The branch itself still counts as written.
              If (lst(j).Write(itm) = False) Then w.RemoveChunk(itm)
            Catch ex As Exception
              w.RemoveChunk(itm)
            End Try
          End If
        Next

      Next

      Return True
    End Function

    ''' <summary>
    ''' Deserializes a data structure from a reader.
    ''' </summary>
    ''' <param name="reader">Reader to deserialize from.</param>
    ''' <returns>True on success; False on failure.</returns>
    Public Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      ' The structure is cleared first, so an early False return leaves it empty. An empty
      ' structure writes Count 0, which Read accepts as an empty tree.
      m_data.Clear()

      Dim n_branches As Integer = 0
      If Not reader.TryGetInt32("Count", n_branches) Then Return False
      ' A branch chunk that is missing, or whose path is empty or unparsable, is skipped without
      ' failing the whole read.
      If n_branches <= 0 Then Return True

      Dim tt As Type = GetType(T)
      ' tt stays set only for a concrete T. In that case every item is created as T and any stored
      ' TypeName is ignored.
      If tt.IsInterface OrElse tt.IsAbstract Then tt = Nothing

      For b As Integer = 0 To n_branches - 1

        Dim r As GH_IO.Serialization.GH_IReader = reader.FindChunk("Branch", b)
        If (r Is Nothing) Then Continue For

        Dim pth As String = Nothing
        r.TryGetString("Path", pth)

        If String.IsNullOrEmpty(pth) Then Continue For

        Dim ghPath As New GH_Path
        If (Not ghPath.FromString(pth)) OrElse ghPath.Length = 0 Then Continue For

        Dim lst As New List(Of T)
        ' The branch is added before its items are read, so a branch with a missing or zero Count
        ' survives as an empty branch.
        m_data.Add(ghPath, lst)

        Dim n_items As Integer = 0
        r.TryGetInt32("Count", n_items)

        If n_items <= 0 Then
          'Branch contains no items.
          Continue For
        End If

        For i As Integer = 0 To (n_items - 1)

          Dim c As GH_IO.Serialization.GH_IReader = r.FindChunk("Item", i)
          If (c Is Nothing) Then
            ' Every item slot adds exactly one entry, either a value or Nothing, so read items
            ' keep the indices they were written with.
            lst.Add(Nothing)
            Continue For
          End If


          Try

            'If T is a concrete type, then no further lookup is necessary.
            Dim item_type As Type = tt
            If item_type Is Nothing Then
              If c.ItemExists("TypeName") Then
                Dim tname As String = c.GetString("TypeName")
                item_type = FindGooType(tname)

                'Make sure the type was resolved.
                If item_type Is Nothing Then
                  Tracing.Assert(New Guid("{C9DEC6BC-DAF3-4689-9BC7-10EA46D0675D}"), "Grasshopper has failed to deserialize some data of type:" & Environment.NewLine & tname)
                End If
              End If
            End If

            'If item_type is still Nothing, then we failed to find an appropriate type.
            If item_type Is Nothing Then

              ' When no type can be found, a chunk with a single value is mapped to a built-in goo
              ' type, and that value is kept only if it is assignable to T. Note that gh_int64
              ' becomes GH_Number and gh_byte becomes GH_Integer.
              If (c.ItemCount = 1) Then
                Dim btype As GH_IO.Types.GH_Item = c.Items(0)
                Dim btemp As IGH_Goo = Nothing
                Select Case c.Items(0).Type
                  Case GH_IO.Types.GH_Types.gh_bool
                    btemp = New Types.GH_Boolean(btype._bool)
                  Case GH_IO.Types.GH_Types.gh_byte
                    btemp = New Types.GH_Integer(CInt(btype._byte))
                  Case GH_IO.Types.GH_Types.gh_date
                    btemp = New Types.GH_Time(btype._date)
                  Case GH_IO.Types.GH_Types.gh_decimal
                    btemp = New Types.GH_Number(System.Convert.ToDouble(btype._decimal))
                  Case GH_IO.Types.GH_Types.gh_single
                    btemp = New Types.GH_Number(btype._single)
                  Case GH_IO.Types.GH_Types.gh_double
                    btemp = New Types.GH_Number(btype._double)
                  Case GH_IO.Types.GH_Types.gh_drawing_color
                    btemp = New Types.GH_Colour(btype._drawing_color)
                  Case GH_IO.Types.GH_Types.gh_guid
                    btemp = New Types.GH_Guid(btype._guid)
                  Case GH_IO.Types.GH_Types.gh_int32
                    btemp = New Types.GH_Integer(btype._int32)
                  Case GH_IO.Types.GH_Types.gh_int64
                    btemp = New Types.GH_Number(btype._int64)
                  Case GH_IO.Types.GH_Types.gh_string
                    btemp = New Types.GH_String(btype._string)
                  Case GH_IO.Types.GH_Types.gh_line
                    Dim ln3 As GH_IO.Types.GH_Line = btype._line
                    btemp = New Types.GH_Line(New Rhino.Geometry.Line(ln3.A.x, ln3.A.y, ln3.A.z, ln3.B.x, ln3.B.y, ln3.B.z))
                  Case GH_IO.Types.GH_Types.gh_plane
                    Dim p3 As GH_IO.Types.GH_Plane = btype._plane
                    Dim origin As New Rhino.Geometry.Point3d(p3.Origin.x, p3.Origin.y, p3.Origin.z)
                    Dim xaxis As New Rhino.Geometry.Vector3d(p3.XAxis.x, p3.XAxis.y, p3.XAxis.z)
                    Dim yaxis As New Rhino.Geometry.Vector3d(p3.YAxis.x, p3.YAxis.y, p3.YAxis.z)
                    btemp = New Types.GH_Plane(New Rhino.Geometry.Plane(origin, xaxis, yaxis))
                  Case GH_IO.Types.GH_Types.gh_point3d
                    Dim pt3 As GH_IO.Types.GH_Point3D = btype._point3d
                    btemp = New Types.GH_Point(New Rhino.Geometry.Point3d(pt3.x, pt3.y, pt3.z))
                  Case GH_IO.Types.GH_Types.gh_interval1d
                    Dim i1 As GH_IO.Types.GH_Interval1D = btype._interval1d
                    btemp = New Types.GH_Interval(New Rhino.Geometry.Interval(i1.a, i1.b))
                  Case GH_IO.Types.GH_Types.gh_interval2d
                    Dim i2 As GH_IO.Types.GH_Interval2D = btype._interval2d
                    btemp = New Types.GH_Interval2D(New Types.UVInterval(New Rhino.Geometry.Interval(i2.u.a, i2.u.b), New Rhino.Geometry.Interval(i2.v.a, i2.v.b)))
                End Select


                If btemp IsNot Nothing AndAlso TypeOf btemp Is T Then
                  Dim tempItem As T = DirectCast(btemp, T)
                  lst.Add(tempItem)
                  Continue For
                End If
              End If

              lst.Add(Nothing)
            Else

              Dim temp As T = Nothing
              Try
                ' This requires a parameterless constructor. Any failure here leaves the slot as
                ' Nothing.
                temp = DirectCast(Activator.CreateInstance(item_type), T)
              Catch ex As Exception
                temp = Nothing
              End Try

              If temp Is Nothing Then
                lst.Add(Nothing)
                Continue For
              End If

              'Read the actual data.
              If temp.Read(c) Then
                lst.Add(temp)
              Else
                lst.Add(Nothing)
              End If

            End If

          Catch ex As Exception
            ' An exception in one item only blanks that item, and reading continues with the next
            ' one.
            lst.Add(Nothing)

          End Try

        Next

      Next

      Return True

    End Function

#End Region
  End Class

End Namespace
