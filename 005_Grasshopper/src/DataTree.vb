Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper

  Public Class DataTree(Of T)
    Implements IGH_DataTree

    ''' <summary>
    ''' Branches are kept sorted by path, so index i in Keys always pairs with index i in Values,
    ''' and "last branch" means last in path order, not most recently added.
    ''' </summary>
    Private m_data As SortedList(Of Grasshopper.Kernel.Data.GH_Path, List(Of T)) = New SortedList(Of Grasshopper.Kernel.Data.GH_Path, List(Of T))()

#Region "constructors"
    ''' <summary>Initializes a new instance of the DataTree class.</summary>
    Public Sub New()
    End Sub

    ''' <summary>Initializes a new instance of the datatree class.</summary>
    ''' <param name="data">Data to add to the tree.</param>
    ''' <param name="root">Root path used for adding data. If null, Zero path is used.</param>
    Public Sub New(data As IEnumerable(Of T), Optional root As Grasshopper.Kernel.Data.GH_Path = Nothing)
      ' A null sequence leaves the tree empty; no root branch is created.
      If data Is Nothing Then Return

      ' Both a null root and a zero-length root fall back to the single-element path {0}.
      If root Is Nothing Then root = New Grasshopper.Kernel.Data.GH_Path(0)
      If root.Length = 0 Then root = New Grasshopper.Kernel.Data.GH_Path(0)

      Dim list As New List(Of T)()
      ' The items are copied into a new list, so later changes to the source sequence do not reach
      ' the tree.
      list.AddRange(data)
      m_data.Add(root, list)
    End Sub
    ''' <summary>Initializes a new instance of the datatree class.</summary>
    ''' <param name="other">Other tree to duplicate.</param>
    Public Sub New(other As DataTree(Of T))
      If other Is Nothing Then Throw New ArgumentNullException("other")

      For i As Integer = 0 To other.m_data.Count - 1
        ' Paths and branch lists are duplicated, but the items are shared: reference-type items in
        ' both trees are the same instances.
        Dim path As New Grasshopper.Kernel.Data.GH_Path(other.m_data.Keys(i))
        Dim list As New List(Of T)(other.m_data.Values(i))
        m_data.Add(path, list)
      Next
    End Sub
    ''' <exclude />
    Public Sub New(other As DataTree(Of T), copyDelegate As DuplicateT)
      If other Is Nothing Then Throw New ArgumentNullException("other")
      If copyDelegate Is Nothing Then Throw New ArgumentNullException("copyDelegate")

      For i As Integer = 0 To other.m_data.Count - 1

        Dim path As New Grasshopper.Kernel.Data.GH_Path(other.m_data.Keys(i))
        Dim list As New List(Of T)(other.m_data.Values(i))

        For j As Integer = 0 To list.Count - 1
          ' The delegate runs once per item, branch by branch in path order, and its result
          ' replaces the item in the new list.
          list(j) = copyDelegate(list(j))
        Next

        m_data.Add(path, list)

      Next
    End Sub
#End Region

#Region "properties"

    ''' <summary>Gets the number of top-level branches.</summary>
    Public ReadOnly Property BranchCount() As Integer Implements IGH_DataTree.BranchCount
      Get
        ' Every stored path counts as a branch; paths are not nested, so this is the total number
        ' of branches.
        Return m_data.Count
      End Get
    End Property

    ''' <summary>Gets the total number of items in this tree.</summary>
    Public ReadOnly Property DataCount() As Integer
      Get
        ' The total is recomputed by walking every branch on each call.
        Dim s As Integer = 0

        For i As Integer = 0 To m_data.Count - 1
          s += m_data.Values(i).Count
        Next

        Return s
      End Get
    End Property

    ''' <summary>
    '''   Gets an indexable collection of Paths for this tree.
    '''   Path indexes correspond to Branch indexes and vice versa.
    ''' </summary>
    Public ReadOnly Property Paths() As IList(Of Grasshopper.Kernel.Data.GH_Path)
      Get
        ' This is a live view of the sorted keys. It reflects later changes to the tree and cannot
        ' be used to add or remove paths.
        Return m_data.Keys
      End Get
    End Property

    ''' <summary>
    '''   Gets an indexable collection of Branches for this tree.
    '''   Branch indexes correspond to Path indexes and vice versa.
    ''' </summary>
    Public ReadOnly Property Branches() As IList(Of List(Of T))
      Get
        ' This is a live view. The returned lists are the tree's own branch lists, so editing them
        ' edits the tree.
        Return m_data.Values
      End Get
    End Property

    ''' <summary>
    '''   Gets a string that explains the topology of this tree. Useful for debugging purposes.
    ''' </summary>
    Public ReadOnly Property TopologyDescription() As String
      Get
        If m_data Is Nothing Then
          Return "null tree"
        ElseIf m_data.Count = 0 Then
          Return "empty tree"
        End If

        Dim s As New List(Of String)()

        s.Add(String.Format("Tree (Branches = {0})", BranchCount))
        For i As Integer = 0 To m_data.Count - 1
          s.Add(String.Format("{0} (N = {1})", m_data.Keys(i).ToString(), m_data.Values(i).Count))
        Next

        Return String.Join(System.Environment.NewLine, s.ToArray())
      End Get
    End Property
#End Region

#Region "methods"
    ''' <summary>Returns a string that represents the current object.</summary>
    ''' <returns>A string that represents the current object.</returns>
    Public Overrides Function ToString() As String
      If m_data Is Nothing Then
        Return "null tree"
      ElseIf m_data.Count = 0 Then
        Return "empty tree"
      End If

      Dim s As New List(Of String)()
      For Each l As List(Of T) In m_data.Values
        s.Add(l.Count.ToString())
      Next

      ' The braces are doubled to escape String.Format. For example, branches holding 2, 0 and 5
      ' items give "tree {2;0;5}".
      Return String.Format("tree {{{0}}}", String.Join(";", s.ToArray()))
    End Function

#Region "indexing arithmetic"

    ''' <summary>
    '''   Checks to see whether a path is present in the tree.
    ''' </summary>
    ''' <param name="path">Path to test.</param>
    ''' <returns>True if path was found, false if the path does not exist.</returns>
    Public Function PathExists(ParamArray path As Integer()) As Boolean
      Return PathExists(New Grasshopper.Kernel.Data.GH_Path(path))
    End Function
    ''' <summary>
    '''   Checks to see whether a path is present in the tree.
    ''' </summary>
    ''' <param name="path">Path to test.</param>
    ''' <returns>True if path was found, false if the path does not exist.</returns>
    Public Function PathExists(path As Grasshopper.Kernel.Data.GH_Path) As Boolean
      Return m_data.ContainsKey(path)
    End Function
    ''' <summary>
    '''   Checks to see whether an item is present in the tree.
    '''   Emphasis has been made on 'item', each path can hold numerous items, which
    '''   are organised in lists that can be indexed. Use this function to see
    '''   whether a particular item index is present in the specified path.
    ''' </summary>
    ''' <param name="path">Path to test.</param>
    ''' <param name="index">Item index to test. Note that this index should be larger or equal to zero and smaller than the branch length.</param>
    ''' <returns>True if item exists, false if it doesn't.</returns>
    Public Function ItemExists(path As Grasshopper.Kernel.Data.GH_Path, index As Integer) As Boolean
      If path Is Nothing Then Throw New ArgumentNullException("path")
      ' A negative index reports false instead of throwing.
      If index < 0 Then Return False

      If Not m_data.ContainsKey(path) Then Return False

      Dim list As List(Of T) = m_data(path)
      If list Is Nothing Then Return False

      Return index < list.Count
    End Function

    ''' <summary>Ensures that a specific path is available in the tree. If a path does
    '''   not exist yet, it is created. The list of items (possibly an empty list) is returned.</summary>
    ''' <param name="path">Path to test.</param>
    ''' <returns>List of values at the specified path.</returns>
    Public Function EnsurePath(ParamArray path As Integer()) As List(Of T)
      Return EnsurePath(New Grasshopper.Kernel.Data.GH_Path(path))
    End Function
    ''' <summary>Ensures that a specific path is available in the tree. If a path does
    '''   not exist yet, it is created. The list of items (possibly an empty list) is returned.</summary>
    ''' <param name="path">Path to test.</param>
    ''' <returns>List of values at the specified path.</returns>
    Public Function EnsurePath(path As Grasshopper.Kernel.Data.GH_Path) As List(Of T)
      ' The stored list itself is returned, not a copy, so adding to it adds to the tree.
      If m_data.ContainsKey(path) Then
        Return m_data(path)
      Else
        Dim list As New List(Of T)()
        m_data.Add(path, list)
        Return list
      End If
    End Function
    ''' <summary>Ensures that a specific path does not have a list associated with it.</summary>
    ''' <param name="path">Elements of the path.</param>
    Public Sub RemovePath(ParamArray path As Integer())
      RemovePath(New Grasshopper.Kernel.Data.GH_Path(path))
    End Sub
    ''' <summary>Ensures that a specific path does not have a list associated with it.</summary>
    ''' <param name="path">Path to remove.</param>
    Public Sub RemovePath(path As Grasshopper.Kernel.Data.GH_Path)
      ' Removing a path that is not present does nothing.
      If m_data.ContainsKey(path) Then m_data.Remove(path)
    End Sub

#End Region

#Region "data access"
    ''' <summary>Gets the path of a branch by index.</summary>
    ''' <param name="index">Index of path.</param>
    ''' <returns>The path that corresponds to that index.</returns>
    Public Function Path(index As Integer) As Grasshopper.Kernel.Data.GH_Path
      ' The index follows sorted path order, not insertion order.
      Return m_data.Keys(index)
    End Function


    ''' <summary>Gets a branch at a specified path. If the path does not exist
    '''   in the tree, null is returned.</summary>
    ''' <param name="path">Path of branch.</param>
    ''' <returns>The branch defined at path, or null.</returns>
    Public Function Branch(ParamArray path As Integer()) As List(Of T)
      Return Branch(New Grasshopper.Kernel.Data.GH_Path(path))
    End Function
    ''' <summary>Gets a branch at a specified path. If the path does not exist
    '''   in the tree, null is returned.</summary>
    ''' <param name="path">Path of branch.</param>
    ''' <returns>The branch defined at path, or null.</returns>
    Public Function Branch(path As Grasshopper.Kernel.Data.GH_Path) As List(Of T)
      ' Callers must check for Nothing, because a missing path does not throw here.
      If Not m_data.ContainsKey(path) Then Return Nothing
      Return m_data(path)
    End Function
    ''' <summary>Gets list a branch with a specified index. If the index is invalid
    '''   an exception is thrown.</summary>
    ''' <param name="index">Index of branch.</param>
    ''' <returns>The branch defined at index.</returns>
    Public Function Branch(index As Integer) As List(Of T)
      Return m_data.Values(index)
    End Function

    ''' <summary>Gets or sets a value in this structure.
    '''   Note that while this function will return default(T)
    '''   in cases of null objects, it will not accept default(T) 
    '''   on a set operation -- you must specify a path ensuring
    '''   function.</summary>
    ''' <param name="path">Branch path.</param>
    ''' <param name="index">Index on branch.</param>
    Default Public Property Item(path As Grasshopper.Kernel.Data.GH_Path, index As Integer) As T
      Get
        ' Neither accessor creates anything. A missing path throws KeyNotFoundException and an
        ' index outside the branch throws ArgumentOutOfRangeException.
        Return m_data(path)(index)
      End Get
      Set
        m_data(path)(index) = value
      End Set
    End Property

#End Region

#Region "data manipulation"
    ''' <summary>Adds an item to the tree.</summary>
    ''' <remarks>
    '''   If no branches have been specified yet, then the item is appended to a
    '''   zero-path branch. If at least one branch exists already then the value
    '''   is copied to the last branch.
    ''' </remarks>
    ''' <param name="data">Data to add.</param>
    Public Sub Add(data As T)
      'Use last known path as it's a lot faster than using first known path.
      If Me.BranchCount = 0 Then
        ' The first Add on an empty tree creates the {0} branch.
        Me.EnsurePath(New Grasshopper.Kernel.Data.GH_Path(0)).Add(data)
      Else
        ' The item goes to the branch with the greatest path, which is not necessarily the last
        ' branch created.
        m_data.Values(Me.BranchCount - 1).Add(data)
      End If
    End Sub
    ''' <summary>Adds an item to the tree at a specific path.</summary>
    ''' <param name="data">Data to add.</param>
    ''' <param name="path">Path of branch to host data.</param>
    Public Sub Add(data As T, path As Grasshopper.Kernel.Data.GH_Path)
      EnsurePath(path).Add(data)
    End Sub
    ''' <summary>Inserts an item to the tree at a specific path and index.</summary>
    ''' <param name="data">Data to add.</param>
    ''' <param name="path">Path of branch to host data.</param>
    ''' <param name="index">Index of branch to host data.</param>
    Public Sub Insert(data As T, path As Grasshopper.Kernel.Data.GH_Path, index As Integer)
      ' The path is created before the index is checked, so it remains even if the assignment
      ' below throws.
      Dim list As List(Of T) = EnsurePath(path)

      If index = list.Count Then
        list.Add(data)
      ElseIf index < list.Count Then
        ' An index inside the branch overwrites the item already there; nothing is shifted.
        list(index) = data
      ElseIf index > list.Count Then
        ' The loop runs from Count through index inclusive. For Count 2 and index 5 it adds four
        ' default(T) items, making the length 6, and slot 5 is then overwritten.
        For i As Integer = list.Count To index
          list.Add(DirectCast(Nothing, T))
        Next
        list(index) = data
      End If
    End Sub
    ''' <summary>Adds a collection of items to the tree.</summary>
    ''' <remarks>
    '''   If no branches have been specified yet, then the data is appended to a
    '''   zero-path branch. If at least one branch exists already then the values
    '''   are copied to the last branch in order.
    ''' </remarks>
    ''' <param name="data">Collection of items to add.</param>
    Public Sub AddRange(data As IEnumerable(Of T))
      'Use last known path as it's a lot faster than using first known path.
      If Me.BranchCount = 0 Then
        Me.EnsurePath(New Grasshopper.Kernel.Data.GH_Path(0)).AddRange(data)
      Else
        ' As with Add, the items go to the branch with the greatest path.
        m_data.Values(Me.BranchCount - 1).AddRange(data)
      End If
    End Sub
    ''' <summary>Adds a collection of items to the tree at a specific path.</summary>
    ''' <param name="data">Collection of items to add.</param>
    ''' <param name="path">Path of branch to copy items into.</param>
    Public Sub AddRange(data As IEnumerable(Of T), path As Grasshopper.Kernel.Data.GH_Path)
      EnsurePath(path).AddRange(data)
    End Sub
#End Region

#End Region

#Region "path manipulation"

    ''' <summary>
    '''   Rearranges the layout of the tree so all paths have
    '''   minimal length (they are trimmed at the end).
    ''' </summary>
    ''' <remarks>Path elements that are identical in all paths are removed.</remarks>
    Public Sub SimplifyPaths() Implements IGH_DataTree.SimplifyPaths
      If m_data.Count <> 0 Then
        If m_data.Count = 1 Then
          'If there's only one branch, don't bother measuring & comparing lengths.
          Dim singlepath As Grasshopper.Kernel.Data.GH_Path = New Grasshopper.Kernel.Data.GH_Path(m_data.Keys(0)(m_data.Keys(0).Length - 1))
          Dim sortedlist As New SortedList(Of Grasshopper.Kernel.Data.GH_Path, List(Of T))(1)
          sortedlist.Add(singlepath, m_data.Values(0))
          ' m_data is replaced rather than edited, so Paths or Branches views taken earlier still
          ' point at the old list.
          m_data = sortedlist
          Return
        End If

        ' Store the length of the shortest path in the set of paths.
        Dim shortestLength As Integer = Int32.MaxValue
        ' Elements are compared only up to the shortest path length; anything beyond that length
        ' is always kept.
        For branchIndex As Integer = 0 To m_data.Count - 1
          shortestLength = System.Math.Min(shortestLength, m_data.Keys(branchIndex).Length)
        Next

        ' Determine whether or not each element is singular.
        ' True means different, false means consistent.
        Dim flags As Boolean() = New Boolean(shortestLength - 1) {}
        ' An element is flagged when any path differs from the first path at that position.
        For index As Integer = 0 To shortestLength - 1
          Dim element As Integer = m_data.Keys(0)(index)
          For branchIndex As Integer = 1 To m_data.Count - 1
            Dim other As Integer = m_data.Keys(branchIndex)(index)
            If other <> element Then
              flags(index) = True
              Exit For
            End If
          Next
        Next

        ' Now re-create the paths.
        Dim data As New SortedList(Of Grasshopper.Kernel.Data.GH_Path, List(Of T))()
        For branchIndex As Integer = 0 To m_data.Count - 1
          Dim path As New Grasshopper.Kernel.Data.GH_Path()
          For index As Integer = 0 To m_data.Keys(branchIndex).Length - 1
            ' For {0;1;0}, {0;2;0} and {0;3;0;4}, only position 1 differs within the shortest
            ' length of 3, so the results are {1}, {2} and {3;4}. A path that matches all others
            ' throughout the shortest length keeps no elements.
            If index >= flags.Length OrElse flags(index) Then path = path.AppendElement(m_data.Keys(branchIndex)(index))
          Next
          ' Paths that were distinct stay distinct. They either differ at a flagged position, or
          ' they differ in length and so keep tails of different lengths.
          data.Add(path, m_data.Values(branchIndex))

        Next

        m_data = data
      End If
    End Sub

    ''' <summary>Create a range of paths 0..1..2..n where n equals the branch count -1.</summary>
    Public Sub RenumberPaths() Implements IGH_DataTree.RenumberPaths
      RenumberPaths("{i}")
    End Sub

    ''' <summary>Create a number of paths using the specified mask.</summary>
    ''' <param name="mask">Mask of path. If not specified then a numeric range of numbered branches is created instead.</param>
    Public Sub RenumberPaths(mask As String) Implements IGH_DataTree.RenumberPaths
      ' A null or empty mask behaves like "{i}".
      If String.IsNullOrEmpty(mask) Then mask = "{i}"

      Dim sortedList As New SortedList(Of Grasshopper.Kernel.Data.GH_Path, List(Of T))

      ' Branches are numbered in their current sorted order, starting at 0.
      For li As Integer = 0 To m_data.Count - 1
        Dim p As New Grasshopper.Kernel.Data.GH_Path()
        ' Every "{i}" is replaced by the branch index, so under "{i}" branch 2 is parsed from "2".
        ' A mask without "{i}" gives every branch the same path, and Add then throws
        ' ArgumentException.
        If Not p.FromString(mask.Replace("{i}", li.ToString())) Then Throw New FormatException("Path mask is not in a correct format: " + mask)

        sortedList.Add(p, m_data.Values(li))
      Next

      ' The tree changes only here, after every path has been parsed and added, so a failing mask
      ' leaves it untouched.
      m_data = sortedList
    End Sub


    ''' <summary>Flattens the tree into a single path.</summary>
    ''' <param name="flatten_path">The path that becomes the sole leaf.</param>
    Public Sub Flatten(Optional flatten_path As Grasshopper.Kernel.Data.GH_Path = Nothing) Implements IGH_DataTree.Flatten
      If flatten_path Is Nothing Then flatten_path = New Grasshopper.Kernel.Data.GH_Path(0)

      ' The items are collected before Clear runs. They follow sorted path order, and null branch
      ' lists are skipped.
      Dim leaf As New List(Of T)()
      For Each list As List(Of T) In m_data.Values
        If list IsNot Nothing Then leaf.AddRange(list)
      Next

      Clear()
      ' The result always has exactly one branch, even if the tree was empty; in that case the
      ' branch is empty.
      m_data.Add(flatten_path, leaf)
    End Sub
    ''' <summary>
    '''   Takes a specific branch and distributes it one level deeper.
    '''   See the Graft Component for a visual explanation of this method.
    ''' </summary>
    ''' <param name="path"></param>
    ''' <param name="skip_nulls">Specifies whether null elements should be skipped when grafting.</param>
    Public Sub Graft(path As Grasshopper.Kernel.Data.GH_Path, Optional skip_nulls As Boolean = False) Implements IGH_DataTree.Graft
      ' If there is no path to graft, simply return.
      If (Not PathExists(path)) Then Return

      ' Graft the required branch. 
      Dim L As List(Of T) = Branch(path)
      ' An empty branch is removed outright and produces no sub-branches.
      If L Is Nothing OrElse L.Count = 0 Then
        RemovePath(path)
        Return
      End If

      For i As Integer = 0 To L.Count - 1
        Dim subBranch As Grasshopper.Kernel.Data.GH_Path = path.AppendElement(i)
        ' The sub-branch is created before the null check. A skipped null therefore still leaves
        ' an empty branch at its index: {0} holding [a, null, b] becomes {0;0}[a], {0;1}[] and
        ' {0;2}[b]. If a sub-path already exists, the item is appended to it.
        Dim subList As List(Of T) = EnsurePath(subBranch)
        If (skip_nulls AndAlso L(i) Is Nothing) Then Continue For
        subList.Add(L(i))
      Next

      ' Remove the original branch.
      RemovePath(path)

    End Sub
    ''' <summary>
    '''   Takes every single branch and distributes them one level deeper.
    '''   See the Graft Component for a visual explanation of this method.
    ''' </summary>
    ''' <param name="skip_nulls">Specifies whether null elements should be skipped when grafting.</param>
    Public Sub Graft(Optional skip_nulls As Boolean = False) Implements IGH_DataTree.Graft
      Dim branches As New List(Of Grasshopper.Kernel.Data.GH_Path)()
      ' The keys are copied first because each Graft adds and removes paths, which would break
      ' enumeration of the live key list. New sub-branches are not grafted again.
      branches.AddRange(m_data.Keys)

      For Each G As Grasshopper.Kernel.Data.GH_Path In branches
        Me.Graft(G, skip_nulls)
      Next

    End Sub


    ''' <summary>
    '''   Merges all the branches of another tree into this one.
    '''   Branches are entirely transferred i.e. copied over.
    ''' </summary>
    ''' <param name="other">Other tree to merge with this tree.</param>
    Public Sub MergeTree(other As DataTree(Of T))
      If other IsNot Nothing Then
        For i As Integer = 0 To other.BranchCount - 1
          ' Items are appended after any existing items at the same path. Only the items are
          ' copied; the other tree's lists are not adopted.
          Me.AddRange(other.Branches(i), other.Paths(i))
        Next
      End If
    End Sub


    ''' <summary>
    '''   Merges all branches of an IGH_Structure object into this one.
    '''   Items in the structure that cannot be cast or converted to the
    '''   correct type are silently ignored.
    ''' </summary>
    ''' <param name="structure">Structure whose branches will be copied.</param>
    ''' <param name="hint">Type hint for streamlined casting.</param>
    Public Sub MergeStructure([structure] As IGH_Structure, hint As IGH_TypeHint) Implements IGH_DataTree.MergeStructure
      If [structure] IsNot Nothing Then
        For i As Integer = 0 To [structure].PathCount - 1

          Dim list As System.Collections.IList = [structure].Branch(i)
          ' The capacity is a hint only, because hinted casts can drop items.
          Dim newList As New List(Of T)(list.Count)

          For j As Integer = 0 To list.Count - 1
            If list(j) Is Nothing Then
              ' A null item becomes default(T), which keeps the position.
              newList.Add(Nothing)
              Continue For
            End If

            Dim target As Object = Nothing

            If hint IsNot Nothing Then
              hint.Cast(list(j), target)

              ' With a hint, an item that fails to cast is dropped, so later items in the branch
              ' shift to lower indices.
              If target IsNot Nothing AndAlso TypeOf target Is T Then
                newList.Add(DirectCast(target, T))
              End If
            Else
              Dim cast As T = Nothing
              ' Without a hint, every non-null item must implement IGH_Goo, or DirectCast throws
              ' InvalidCastException. A failed CastTo keeps the position by adding default(T).
              If DirectCast(list(j), IGH_Goo).CastTo(cast) Then
                newList.Add(cast)
              Else
                newList.Add(Nothing)
              End If
            End If
          Next

          ' Items are appended to any branch already at this path.
          Me.AddRange(newList, [structure].Path(i))

        Next
      End If
    End Sub

    ''' <summary>Erases the content of this tree.</summary>
    Public Sub Clear() Implements IGH_DataTree.Clear
      ' Paths and branches are both removed; ClearData keeps the paths.
      m_data.Clear()
    End Sub


    ''' <summary>
    '''   Removes all data from the tree, but leaves an empty branch-structure.
    '''   To fully remove all data and branches, call Clear.
    ''' </summary>
    Public Sub ClearData() Implements IGH_DataTree.ClearData
      For Each list As List(Of T) In m_data.Values
        list.Clear()
      Next
    End Sub

    ''' <summary>Minimizes memory footprint by trimming excess capacity.</summary>
    Public Sub TrimExcess() Implements IGH_DataTree.TrimExcess
      For Each bl As List(Of T) In m_data.Values
        bl.TrimExcess()
      Next

      ' The branch lists are trimmed first, then the sorted list's own capacity.
      m_data.TrimExcess()
    End Sub

    ''' <summary>
    '''   Returns a flattened list with all the items in this tree.
    '''   The items are ordered by path and order of insertion.
    ''' </summary>
    ''' <returns>A list containing all the items in the tree.</returns>
    Public Function AllData() As List(Of T)
      ' The capacity is preset to the total count so the result never regrows, at the cost of an
      ' extra pass over all branches.
      Dim data As New List(Of T)(Me.DataCount)
      For Each list As List(Of T) In m_data.Values
        data.AddRange(list)
      Next
      Return data
    End Function


    ''' <summary>
    '''   Merges the tree with a parameter. Note that objects that inherit from
    '''   IGH_Structure should undergo a manual 'cast' before they are merged with 
    '''   a parameter. This function acts as an IGH_StructureAware interface.
    ''' </summary>
    ''' <param name="param">Parameter to set volatile data to.</param>
    ''' <returns>True on success, false on failure.</returns>
    Public Function MergeWithParameter(param As Kernel.IGH_Param) As Boolean Implements IGH_DataTree.MergeWithParameter
      If param Is Nothing Then Return False

      For i As Integer = 0 To m_data.Count - 1
        ' The tree's own branch lists are handed to the parameter, in sorted path order.
        param.AddVolatileDataList(m_data.Keys(i), m_data.Values(i))
      Next

      ' Any non-null parameter reports success.
      Return True
    End Function
#End Region

    ''' <summary>
    '''   Defines a method that can duplicate an object.
    '''   When implemented and passed to a constructor, this allows you to control
    '''   how T instances are copied in a deep structure duplication. This method
    '''   is typically used to implement copy constructors for object generators.
    ''' </summary>
    ''' <param name="original">Original instance.</param>
    ''' <returns>Deep copy of the original instance.</returns>
    Public Delegate Function DuplicateT(original As T) As T
  End Class

End Namespace
