Namespace Grasshopper.Kernel.Geometry
  ''' <summary>
  ''' Null entries are allowed anywhere in the list, and every method skips or keeps them rather
  ''' than failing. m_sort records which order the list is known to be in. Methods that may break
  ''' that order reset it to none, and the binary searches refuse to run unless it matches.
  ''' </summary>
  Public Class Node3List
    '********************************************
    '*               M E M B E R S              *
    '********************************************

#Region "members"
    ''' <summary>
    ''' Storage location for data.
    ''' </summary>
    Private m_nodes As List(Of Node3)
    ''' <summary>
    ''' Denotes the current sort type applied to the list.
    ''' </summary>
    Private m_sort As NodeListSort
    ''' <summary>
    ''' List of sort types
    ''' </summary>
    Public Enum NodeListSort
      ''' <summary>
      ''' No order is known, so the next Sort call with any other type always re-sorts.
      ''' </summary>
      none
      X
      Y
      Z
      Index
    End Enum
#End Region

    '********************************************
    '*             C O N S T R U C T O R S      *
    '********************************************

#Region "constructors"
    ''' <summary>
    ''' Creates a new empty list.
    ''' </summary>
    Public Sub New()
      m_nodes = New List(Of Node3)
      m_sort = NodeListSort.none
    End Sub
    ''' <summary>
    ''' Copies ontents from a sequence of nodes into a new Node3List.
    ''' </summary>
    ''' <param name="L"></param>
    Public Sub New(ByVal L As IEnumerable(Of Node3))
      m_nodes = New List(Of Node3)
      m_sort = NodeListSort.none
      ' The list holds the same Node3 objects as L, not copies, so later edits to a node are seen
      ' through both.
      m_nodes.AddRange(L)
    End Sub
    ''' <summary>
    ''' Creates a full copy of a node list.
    ''' </summary>
    ''' <param name="L"></param>
    Public Sub New(ByVal L As Node3List)
      m_nodes = New List(Of Node3)
      m_sort = NodeListSort.none
      ' Node order and coordinates are carried over unchanged, so the source's cached sort still
      ' holds and is copied too.
      m_nodes.Capacity = L.m_nodes.Count
      m_sort = L.m_sort
      For j As Integer = 0 To L.m_nodes.Count - 1
        If (L.m_nodes(j) Is Nothing) Then
          m_nodes.Add(Nothing)
        Else
          ' Each node is copied, so moving nodes here does not move the source's nodes. Null slots
          ' stay null to keep positions aligned.
          m_nodes.Add(New Node3(L.m_nodes(j)))
        End If
      Next
    End Sub
    ''' <summary>
    ''' Creates a Node3List based on geometry points.
    ''' </summary>
    ''' <param name="pts">Collection of geometry points.</param>
    Public Sub New(ByVal pts As IEnumerable(Of Types.GH_Point))
      m_nodes = New List(Of Node3)
      m_sort = NodeListSort.none
      If (pts IsNot Nothing) Then
        For Each pt As Types.GH_Point In pts
          ' Invalid points become null slots rather than being skipped, so list index i still
          ' matches input index i.
          If (Not pt.IsValid) Then
            m_nodes.Add(Nothing)
          Else
            ' Every node starts with tag -1. RenumberNodes can replace it with the list position.
            m_nodes.Add(New Node3(pt.Value.X, pt.Value.Y, pt.Value.Z, -1))
          End If
        Next
      End If
    End Sub
    ''' <summary>
    ''' Creates a Node3List based on geometry points.
    ''' </summary>
    ''' <param name="pts">Collection of geometry points.</param>
    Public Sub New(ByVal pts As IEnumerable(Of Rhino.Geometry.Point3d))
      m_nodes = New List(Of Node3)
      m_sort = NodeListSort.none
      If (pts IsNot Nothing) Then
        For Each pt As Rhino.Geometry.Point3d In pts
          ' Unlike the GH_Point overload there is no validity test here, so every point produces a
          ' node and no null slots appear.
          m_nodes.Add(New Node3(pt.X, pt.Y, pt.Z, -1))
        Next
      End If
    End Sub
#End Region

    '********************************************
    '*      E D I T I N G   N O D E S           *
    '********************************************

#Region "edit nodes"
    ''' <summary>
    ''' Add a single Node to the end of the list.
    ''' </summary>
    ''' <param name="node">New Node to be added.</param>
    Public Sub Append(ByVal node As Node3)
      m_nodes.Add(node)
      ' A new node at the end can break any sorted order, so the cached sort is dropped.
      ExpireSequence()
    End Sub
    ''' <summary>
    ''' Adds a series of Nodes to the end of the list.
    ''' </summary>
    ''' <param name="nodes">A collection of Nodes.</param>
    Public Sub AppendRange(ByVal nodes As IEnumerable(Of Node3))
      m_nodes.AddRange(nodes)
      ExpireSequence()
    End Sub
    ''' <summary>
    ''' Add a single Node to a specified list position.
    ''' </summary>
    ''' <param name="index">Insertion position in list.</param>
    ''' <param name="node">New Node.</param>
    Public Sub Insert(ByVal index As Integer, ByVal node As Node3)
      m_nodes.Insert(index, node)
      ' An inserted node can land out of order, so the cached sort is dropped.
      ExpireSequence()
    End Sub
    ''' <summary>
    ''' Inserts a series of Nodes at a specific position inside the list.
    ''' </summary>
    ''' <param name="index">Insertion position in list.</param>
    ''' <param name="nodes">A collection of Nodes.</param>
    Public Sub InsertRange(ByVal index As Integer, ByVal nodes As IEnumerable(Of Node3))
      m_nodes.InsertRange(index, nodes)
      ExpireSequence()
    End Sub
    ''' <summary>
    ''' Removes a single Node from the list.
    ''' </summary>
    ''' <param name="node">Node to be removed.</param>
    ''' <returns>True if the element was removed successfully, False otherwise.</returns>
    Public Function Remove(ByVal node As Node3) As Boolean
      ' Removing keeps the remaining nodes in their relative order, so the cached sort stays valid
      ' and is not reset.
      Return m_nodes.Remove(node)
    End Function
    ''' <summary>
    ''' Removes a Node from a specific list location.
    ''' </summary>
    ''' <param name="index">Element index.</param>
    Public Sub RemoveAt(ByVal index As Integer)
      ' As with Remove, the rest keep their order and the cached sort survives. Positions after
      ' index shift down by one.
      m_nodes.RemoveAt(index)
    End Sub
    ''' <summary>
    ''' Gets or sets a Node element inside the list.
    ''' </summary>
    ''' <param name="i">Index of Node. This number must be a value from 0 to Count-1</param>
    Default Public Property Node(ByVal i As Integer) As Node3
      Get
        Return m_nodes(i)
      End Get
      Set(value As Node3)
        m_nodes(i) = value
        ExpireSequence()
      End Set
    End Property
    ''' <summary>
    ''' Gets the number of Nodes inside this list.
    ''' </summary>
    Public ReadOnly Property Count As Integer
      Get
        Return m_nodes.Count
      End Get
    End Property
    ''' <summary>
    ''' Gets or sets the capacity of the internal list.
    ''' </summary>
    Public Property Capacity As Integer
      Get
        Return m_nodes.Capacity
      End Get
      Set(value As Integer)
        ' List(Of T) throws if this is set below Count.
        m_nodes.Capacity = value
      End Set
    End Property
    ''' <summary>
    ''' Comparison class for fuzzy equality in Node3 compartisons
    ''' </summary>
    Private Class FuzzyNode3Comparer
      Implements IComparer(Of Node3)
      Private m_fuzz As Double
      Public Sub New(ByVal fuzz As Double)
        Me.m_fuzz = fuzz
      End Sub
      ''' <summary>
      ''' Two nodes count as equal when every coordinate differs by less than the fuzz, an absolute
      ''' tolerance with no scaling by size. Otherwise Node3.CompareTo decides the order the
      ''' SortedDictionary needs to place the key. Nulls sort before every node.
      ''' </summary>
      Public Function Compare(A As Node3, B As Node3) As Integer Implements IComparer(Of Node3).Compare
        If (A Is Nothing) Then Return If(B Is Nothing, 0, -1)
        If (B Is Nothing) Then Return 1
        Dim x As Double = Math.Abs((A.x - B.x))
        Dim y As Double = Math.Abs((A.y - B.y))
        Dim z As Double = Math.Abs((A.z - B.z))
        If (x < Me.m_fuzz AndAlso y < Me.m_fuzz AndAlso z < Me.m_fuzz) Then Return 0
        Return A.CompareTo(B)
      End Function
    End Class
    ''' <summary>
    ''' Performs a fuzzy culling of duplicate Nodes. 
    ''' Note that this is a purely numeric test and a culled Node may have geometric properties different than those remaning.
    ''' </summary>
    ''' <returns>The number of nodes removed.</returns>
    Public Function CullDuplicates() As Integer
      ' Duplicates are judged with a fixed absolute tolerance of 1e-12 on each coordinate.
      Dim c As New FuzzyNode3Comparer(0.000000000001)
      Dim d As New SortedDictionary(Of Node3, Integer)(c)
      Dim culls As Integer = 0
      Dim initialCount As Integer = 0
      ' In this compaction culls is the write slot and never passes i, so no unread entry is
      ' overwritten. The first copy of each point is kept, and surviving nodes keep their relative
      ' order.
      For i As Integer = 0 To Me.m_nodes.Count - 1
        If (Me.m_nodes(i) Is Nothing) Then
          ' Null slots are dropped and counted along with duplicates.
          initialCount += 1
        Else
          If (d.ContainsKey(Me.m_nodes(i))) Then
            initialCount += 1
          Else
            d.Add(Me.m_nodes(i), 1)
            Me.m_nodes(culls) = Me.m_nodes(i)
            culls += 1
          End If
        End If
      Next
      If (culls < Me.m_nodes.Count) Then
        ' This trims the tail left over after compaction. Example: 5 entries with one null and one
        ' duplicate leave culls = 3, so 2 are removed and 2 is returned.
        Me.m_nodes.RemoveRange(culls, (Me.m_nodes.Count - culls))
      End If
      ' The count includes nulls, not only duplicates. No sort reset is needed because relative
      ' order is unchanged.
      Return initialCount
    End Function
    ''' <summary>
    ''' Detect duplicate points and remove all but the first one.
    ''' </summary>
    ''' <returns>The number of nodes that were removed.</returns>
    Public Function NullifyDuplicates() As Integer
      Dim c As New FuzzyNode3Comparer(0.000000000001)
      Dim d As New SortedDictionary(Of Node3, Integer)(c)
      Dim nullCount As Integer = 0
      ' Positions are kept, so node indices and the list length stay the same. Only later copies
      ' are set to null.
      For i As Integer = 0 To Me.m_nodes.Count - 1
        If (Me.m_nodes(i) IsNot Nothing) Then
          If (d.ContainsKey(Me.m_nodes(i))) Then
            nullCount += 1
            Me.m_nodes(i) = Nothing
          Else
            d.Add(Me.m_nodes(i), 1)
          End If
        End If
      Next
      ' Slots that were already null are not counted.
      Return nullCount
    End Function
    ''' <summary>
    ''' Culls null references from the list. This immediately changes all Node
    ''' indexes.
    ''' </summary>
    ''' <returns>The number of nodes that were removed.</returns>
    Public Function CullNullRefs() As Integer
      Dim culls As Integer = 0
      Dim nulls As Integer = 0
      ' This uses the same compaction as CullDuplicates. Order is kept, so the cached sort still
      ' holds.
      For i As Integer = 0 To Me.m_nodes.Count - 1
        If (Me.m_nodes(i) Is Nothing) Then
          nulls += 1
        Else
          Me.m_nodes(culls) = Me.m_nodes(i)
          culls += 1
        End If
      Next
      If (culls < Me.m_nodes.Count) Then
        Me.m_nodes.RemoveRange(culls, (Me.m_nodes.Count - culls))
      End If
      Return nulls
    End Function
#End Region

    '********************************************
    '*  P R O P E R T I E S   &   M E T H O D S *
    '********************************************

#Region "properties and public methods"
    ''' <summary>
    ''' Gets direct access to the internal list of nodes.
    ''' </summary>
    Public Property InternalList As List(Of Node3)
      Get
        ' This is the live list. Edits made through it bypass ExpireSequence, so call
        ' ExpireSequence after changing order or contents that way.
        Return Me.m_nodes
      End Get
      Set(value As List(Of Node3))
        ' The given list is stored by reference, not copied, and may contain nulls.
        Me.m_nodes = value
        Me.ExpireSequence()
      End Set
    End Property
    ''' <summary>
    ''' Removes all items from the list.
    ''' </summary>
    Public Sub Clear()
      Me.m_nodes.Clear()
      ' An empty list has no known order, so the next Sort always runs.
      Me.m_sort = NodeListSort.none
    End Sub

    ''' <summary>
    ''' Jiggle all nodes' locations.
    ''' </summary>
    ''' <param name="amount">Maximum amount of movement in a given direction.</param>
    Public Sub JitterNodes(ByVal amount As Double)
      ' The fixed seed means the same list and amount always get the same offsets, so results
      ' repeat between runs.
      Dim r As New Random(623)
      Dim n As Integer = Me.m_nodes.Count
      For i As Integer = 0 To n - 1
        If (Not (Me.m_nodes(i) Is Nothing)) Then
          ' Each offset lies in [-amount/2, +amount/2). Example: amount 2 moves each coordinate by
          ' between -1 and just under +1. Nodes are changed in place, so lists sharing these
          ' objects see the move.
          Me.m_nodes(i).x += (amount * r.NextDouble()) - (0.5 * amount)
          Me.m_nodes(i).y += (amount * r.NextDouble()) - (0.5 * amount)
          Me.m_nodes(i).z += (amount * r.NextDouble()) - (0.5 * amount)
        End If
      Next
      Me.ExpireSequence()
    End Sub
    ''' <summary>
    ''' Invalidates the previous sequence number.
    ''' This method forces the next call to Sort() to actually re-order the list.
    ''' </summary>
    Public Sub ExpireSequence()
      m_sort = NodeListSort.none
    End Sub
    ''' <summary>
    ''' Sorts the list according to X, Y, Z or index values. This method places all
    ''' null Node references at the beginning of the list.
    ''' </summary>
    ''' <param name="type">Sort type (X,Y,I or Z). </param>
    ''' <remarks>
    ''' If you call Sort more than once, the method will only actually re-sort the list
    ''' if the order changes. The previous sort sequence is invalidated when you add a 
    ''' node to the list.
    ''' You can use ExpireSequence() to force a re-sort when the next call to Sort() happens.
    ''' </remarks>
    Public Sub Sort(ByVal type As NodeListSort)
      ' The sort is skipped when the cached type already matches. Sort(none) only resets the cache
      ' and leaves the order as is. List.Sort is not stable, so nodes that compare equal may swap
      ' places.
      If (Me.m_sort <> type) Then
        Me.m_sort = type
        Select Case (type)
          Case NodeListSort.X
            Me.m_nodes.Sort(AddressOf Comparison_XAscending)
          Case NodeListSort.Y
            Me.m_nodes.Sort(AddressOf Comparison_YAscending)
          Case NodeListSort.Z
            Me.m_nodes.Sort(AddressOf Comparison_ZAscending)
          Case NodeListSort.Index
            Me.m_nodes.Sort(AddressOf Comparison_IAscending)
        End Select
      End If
    End Sub
    ''' <summary>
    ''' Renumber all on-index Nodes according to their position inside the list.
    ''' </summary>
    Public Sub RenumberNodes()
      If (Me.m_nodes.Count > 0) Then
        For i As Integer = 0 To Me.m_nodes.Count - 1
          If (Not (Me.m_nodes(i) Is Nothing)) Then
            ' The tag becomes the list position with null slots counted, so tags have gaps where
            ' nulls sit. Example: [A, null, B] gives A tag 0 and B tag 2.
            Me.m_nodes(i).tag = i
          End If
        Next
      End If
    End Sub
    ''' <summary>
    ''' Compares Node values.
    ''' </summary>
    Private Shared Function Comparison_XAscending(A As Node3, B As Node3) As Integer
      ' All comparers put null before any node, which is why Sort leaves nulls at the start.
      If (A Is Nothing) Then
        Return If((B Is Nothing), 0, -1)
      End If
      If (B Is Nothing) Then
        Return 1
      End If
      ' Ties on X are broken by Y and then Z, giving a full order on position.
      Dim num As Integer = A.x.CompareTo(B.x)
      If (num = 0) Then
        Dim num2 As Integer = A.y.CompareTo(B.y)
        If (num2 = 0) Then
          Return A.z.CompareTo(B.z)
        End If
        Return num2
      End If
      Return num
    End Function
    ''' <summary>
    ''' Compares Node values.
    ''' </summary>
    Private Shared Function Comparison_YAscending(A As Node3, B As Node3) As Integer
      If (A Is Nothing) Then
        Return If((B Is Nothing), 0, -1)
      End If
      If (B Is Nothing) Then
        Return 1
      End If
      ' Ties on Y are broken by X and then Z.
      Dim num As Integer = A.y.CompareTo(B.y)
      If (num = 0) Then
        Dim num2 As Integer = A.x.CompareTo(B.x)
        If (num2 = 0) Then
          Return A.z.CompareTo(B.z)
        End If
        Return num2
      End If
      Return num
    End Function
    ''' <summary>
    ''' Compares Node values.
    ''' </summary>
    Private Shared Function Comparison_ZAscending(A As Node3, B As Node3) As Integer
      If (A Is Nothing) Then
        Return If((B Is Nothing), 0, -1)
      End If
      If (B Is Nothing) Then
        Return 1
      End If
      ' Ties on Z are broken by X and then Y.
      Dim num As Integer = A.z.CompareTo(B.z)
      If (num = 0) Then
        Dim num2 As Integer = A.x.CompareTo(B.x)
        If (num2 = 0) Then
          Return A.y.CompareTo(B.y)
        End If
        Return num2
      End If
      Return num
    End Function
    ''' <summary>
    ''' Compares Node index values.
    ''' </summary>
    Private Shared Function Comparison_IAscending(A As Node3, B As Node3) As Integer
      If (A Is Nothing) Then
        Return If((B Is Nothing), 0, -1)
      End If
      If (B Is Nothing) Then
        Return 1
      End If
      ' Only the tag is compared, so nodes with equal tags have no defined order.
      Return A.tag.CompareTo(B.tag)
    End Function
    ''' <summary>
    ''' Performs a binary search on a list that has been previously sorted by X.
    ''' </summary>
    ''' <param name="x">X-value to look for.</param>
    ''' <returns>The zero-based index of the Node if found.</returns>
    Public Function BinarySearch_X(ByVal x As Double) As Integer
      ' The search is only valid on the matching order. Any append, insert or jitter resets the
      ' cache and makes this throw until Sort is called again.
      If (Me.m_sort <> NodeListSort.X) Then
        Throw New System.Exception("Invalid BinarySearch operation for sort cache")
      End If
      ' Comparer_X compares X alone, the primary key of the X sort, so the probe's other
      ' coordinates do not matter. List.BinarySearch returns the bitwise complement of the
      ' insertion point when no node has this X, and any one of several nodes sharing it.
      Return Me.m_nodes.BinarySearch(New Node3(x, 0, 0, 0), New Comparer_X())
    End Function
    ''' <summary>
    ''' Performs a binary search on a list that has been previously sorted by Y.
    ''' </summary>
    ''' <param name="y">Y-value to look for.</param>
    ''' <returns>The zero-based index of the Node if found.</returns>
    Public Function BinarySearch_Y(ByVal y As Double) As Integer
      If (Me.m_sort <> NodeListSort.Y) Then
        Throw New System.Exception("Invalid BinarySearch operation for sort cache")
      End If
      Return Me.m_nodes.BinarySearch(New Node3(0, y, 0, 0), New Comparer_Y())
    End Function
    ''' <summary>
    ''' Performs a binary search on a list that has been previously sorted by Z.
    ''' </summary>
    ''' <param name="z">Z-value to look for.</param>
    ''' <returns>The zero-based index of the Node if found.</returns>
    Public Function BinarySearch_Z(ByVal z As Double) As Integer
      If (Me.m_sort <> NodeListSort.Z) Then
        Throw New System.Exception("Invalid BinarySearch operation for sort cache")
      End If
      Return Me.m_nodes.BinarySearch(New Node3(0, 0, z, 0), New Comparer_Z())
    End Function
    ''' <summary>
    ''' Performs a binary search on a list that has been previously sorted by Index.
    ''' </summary>
    ''' <param name="i">Index to look for.</param>
    ''' <returns>The zero-based index of the Node if found.</returns>
    Public Function BinarySearch_I(ByVal i As Integer) As Integer
      If (Me.m_sort <> NodeListSort.Index) Then
        Throw New System.Exception("Invalid BinarySearch operation for sort cache")
      End If
      ' The probe carries the index in its tag. Results follow the same rules as BinarySearch_X.
      Return Me.m_nodes.BinarySearch(New Node3(0, 0, 0, i), New Comparer_I())
    End Function
    ''' <summary>
    ''' This single-key comparer is used only for searching. Nulls sort low to agree with the Sort
    ''' comparers.
    ''' </summary>
    Private Class Comparer_X
      Implements IComparer(Of Node3)
      Public Function Compare(x As Node3, y As Node3) As Integer Implements IComparer(Of Node3).Compare
        If (x Is Nothing) Then
          Return If((y Is Nothing), 0, -1)
        End If
        If (y Is Nothing) Then
          Return 1
        End If
        Return x.x.CompareTo(y.x)
      End Function
    End Class
    Private Class Comparer_Y
      Implements IComparer(Of Node3)
      Public Function Compare(x As Node3, y As Node3) As Integer Implements IComparer(Of Node3).Compare
        If (x Is Nothing) Then
          Return If((y Is Nothing), 0, -1)
        End If
        If (y Is Nothing) Then
          Return 1
        End If
        Return x.y.CompareTo(y.y)
      End Function
    End Class
    Private Class Comparer_Z
      Implements IComparer(Of Node3)
      Public Function Compare(x As Node3, y As Node3) As Integer Implements IComparer(Of Node3).Compare
        If (x Is Nothing) Then
          Return If((y Is Nothing), 0, -1)
        End If
        If (y Is Nothing) Then
          Return 1
        End If
        Return x.z.CompareTo(y.z)
      End Function
    End Class
    Private Class Comparer_I
      Implements IComparer(Of Node3)
      Public Function Compare(x As Node3, y As Node3) As Integer Implements IComparer(Of Node3).Compare
        If (x Is Nothing) Then
          Return If((y Is Nothing), 0, -1)
        End If
        If (y Is Nothing) Then
          Return 1
        End If
        Return x.tag.CompareTo(y.tag)
      End Function
    End Class
    ''' <summary>
    ''' Finds the N nodes that are closest and within the specified distance range.
    ''' </summary>
    ''' <param name="x">X-coordinate of sample point.</param>
    ''' <param name="y">Y-coordinate of sample point.</param>
    ''' <param name="z">Z-coordinate of sample point.</param>
    ''' <param name="N">Maximum number of solutions to find.</param>
    ''' <param name="min_dist_squared">Minimum distance (squared) to look for values.</param>
    ''' <param name="max_dist_squared">Maximum distance (squared) to look for values.</param>
    ''' <returns>
    ''' A list of all points within the search radus.
    ''' If more than N points are found, the closest N will be returned.
    ''' Closest node is at index 0, farthest node at index m-1.
    ''' </returns>
    Public Function NearestNodes(ByVal x As Double, ByVal y As Double, ByVal z As Double, ByVal N As Integer, Optional ByVal min_dist_squared As Double = Double.MinValue, Optional ByVal max_dist_squared As Double = Double.MaxValue) As List(Of Integer)
      Dim distances As New List(Of Double)()
      Dim tags As New List(Of Integer)()
      ' The result holds list positions, not node tags. Null slots are skipped.
      For i As Integer = 0 To Me.m_nodes.Count - 1
        If (Me.m_nodes(i) IsNot Nothing) Then
          Dim d As Double = Me.m_nodes(i).DistanceSquared(x, y, z)
          ' Both bounds are inclusive. Example: a node at (3,4,0) searched from the origin has
          ' distance squared 25 and is kept when max_dist_squared is 25.
          If (Not (d > max_dist_squared) AndAlso Not (d < min_dist_squared)) Then
            distances.Add(d)
            tags.Add(i)
          End If
        End If
      Next
      Dim keys As Double() = distances.ToArray()
      Dim items As Integer() = tags.ToArray()
      ' This sorts the positions by distance. Equal distances have no defined order.
      Array.Sort(keys, items)
      tags.Clear()
      tags.Capacity = items.Length
      tags.AddRange(items)
      ' An N of 0 gives an empty list, and a negative N makes RemoveRange throw.
      If (tags.Count > N) Then
        tags.RemoveRange(N, (tags.Count - N))
      End If
      Return tags
    End Function
    ''' <summary>
    ''' Gets the bounding box of a node list with the specified bounding box
    ''' parameters. Nodes in a set are considered to be a list of 3-dimentional
    ''' points.
    ''' </summary>
    ''' <param name="growthFactor">
    ''' The root/parent bounding box is always exactly equal to the best-fit
    ''' bounding box of the contained nodes. For this reason, nodes always lie
    ''' exactly on the outer faces of the bounding box. Normally this should be
    ''' fine except that it leads to border cases during node to child leaf
    ''' determination. This variable specifies the percent of increase along
    ''' each primary axis (+x,+y,+z) of the bounding box for root/parent leafs
    ''' only. If this parameter is 0, then the bounding box exactly contains
    ''' the nodes. A value of 1 means increase size by 1 times total length.
    ''' CreateTree() will add this value to the length of each primary direction.
    ''' </param>
    ''' <param name="forceSquareLeaves">
    ''' Specifies whether the bounding box should be forced to form a perfect
    ''' cube (Z not ignored) with bounding faces of equal length. Setting this
    ''' parameter to true will ensure that all termination points lie at the same
    ''' distance from the center of the grid space.
    ''' </param>
    ''' <param name="x0"></param>
    ''' <param name="y0"></param>
    ''' <param name="x1"></param>
    ''' <param name="y1"></param>
    ''' <returns>true if the bounding box exists (nodes set contains at least
    ''' one non-null reference) - false otherwise.</returns>
    Public Function BoundingBox(ByVal GrowthFactor As Double, ByVal ForceSquareLeaves As Boolean, ByRef x0 As Double, ByRef x1 As Double, ByRef y0 As Double, ByRef y1 As Double, ByRef z0 As Double, ByRef z1 As Double) As Boolean
      ' An empty list returns False with the ByRef values untouched. A list of only nulls returns
      ' False below. In neither case are the values usable bounds.
      If (Me.m_nodes.Count = 0) Then
        Return False
      End If
      x0 = Double.MaxValue
      x1 = Double.MinValue
      y0 = Double.MaxValue
      y1 = Double.MinValue
      z0 = Double.MaxValue
      z1 = Double.MinValue
      For i As Integer = 0 To Me.m_nodes.Count - 1
        If (Me.m_nodes(i) IsNot Nothing) Then
          x0 = Math.Min(x0, Me.m_nodes(i).x)
          x1 = Math.Max(x1, Me.m_nodes(i).x)
          y0 = Math.Min(y0, Me.m_nodes(i).y)
          y1 = Math.Max(y1, Me.m_nodes(i).y)
          z0 = Math.Min(z0, Me.m_nodes(i).z)
          z1 = Math.Max(z1, Me.m_nodes(i).z)
        End If
      Next
      ' x0 is still Double.MaxValue only if no node was seen, meaning every slot was null.
      If (x0 > x1) Then
        Return False
      End If
      Dim DX As Double = (x1 - x0)
      Dim DY As Double = (y1 - y0)
      Dim DZ As Double = (z1 - z0)
      ' Growth is applied to both sides, so an axis grows by 2 * GrowthFactor times its span.
      ' Example: X from 0 to 10 with GrowthFactor 0.1 becomes -1 to 11. A single point or
      ' coincident points give a zero-size box that growth cannot widen.
      x0 = (x0 - (GrowthFactor * DX))
      x1 = (x1 + (GrowthFactor * DX))
      y0 = (y0 - (GrowthFactor * DY))
      y1 = (y1 + (GrowthFactor * DY))
      z0 = (z0 - (GrowthFactor * DZ))
      z1 = (z1 + (GrowthFactor * DZ))
      ' Padding uses the spans measured before growth. Example with GrowthFactor 0: spans 10, 4
      ' and 2 pad Y by 3 and Z by 4 on each side, giving a 10 x 10 x 10 box.
      If (ForceSquareLeaves) Then
        If ((DX >= DY) AndAlso (DX >= DZ)) Then
          y0 = (y0 - (0.5 * (DX - DY)))
          y1 = (y1 + (0.5 * (DX - DY)))
          z0 = (z0 - (0.5 * (DX - DZ)))
          z1 = (z1 + (0.5 * (DX - DZ)))
        ElseIf ((DY >= DX) AndAlso (DY >= DZ)) Then
          x0 = (x0 - (0.5 * (DY - DX)))
          x1 = (x1 + (0.5 * (DY - DX)))
          z0 = (z0 - (0.5 * (DY - DZ)))
          z1 = (z1 + (0.5 * (DY - DZ)))
        ElseIf ((DZ >= DX) AndAlso (DZ >= DY)) Then
          x0 = (x0 - (0.5 * (DZ - DX)))
          x1 = (x1 + (0.5 * (DZ - DX)))
          y0 = (y0 - (0.5 * (DZ - DY)))
          y1 = (y1 + (0.5 * (DZ - DY)))
        End If
      End If
      Return True
    End Function
    ''' <summary>
    ''' Creates a searchable node tree from the current list of nodes.
    ''' </summary>
    ''' <param name="GrowthFactor">
    ''' The root/parent leaf is formed from the bounding box of the initial set of
    ''' nodes. This leads to border-cases whereby some searches miss grid cells
    ''' that fall outside the bounding box but are within GrowthFactor. This value
    ''' should be >= 0 and specifies a percentage of increase in size in all
    ''' directions for the root leaf. A GrowthFactor of 1 means that the bounding
    ''' box is enlarged to twice its original volume. This variable is redundant
    ''' when the existing NodeSet is just translated inside a limited area
    ''' (overall). When the area boundries are changed on the fly, or for animated
    ''' point sets, the GrowthFactor becomes more meaningful (to prevent missing
    ''' points).
    ''' </param>
    ''' <param name="SquareLeaves">
    ''' If true, then nodes are not only grouped in the X-Y plane (which is a grid)
    ''' but in the X-Y-Z volume (which forms a cubic grid). Using this variable
    ''' ensures that the "sparse-population" algorithms find exactly N points that
    ''' are less than or equal to Range from a specific location. If false, then the
    ''' ineffective Z-coordinate is ignored, and the more widespread "dense-population"
    ''' algorithms will be called by Node3List class functions.
    ''' </param>
    ''' <param name="GroupLimit">
    ''' Normally if a subdivided leaf of the tree contains a huge number of nodes, it
    ''' means that some of the points have the same coordinates or effectively the
    ''' same coordinates (X-Y only or X-Y-Z if you chose to square the leaves). The
    ''' grouplimit establishes a maximum number of nodes that can be in a single leaf
    ''' already, and is there to prevent subdivision of leaves that already meet this
    ''' criterion. Setting this number too high means that you could potentially have
    ''' an N^2 search if your node set has a lot of doubles or redundant references.
    ''' Setting this number too low will result in a much larger tree and more
    ''' time-intensive createTree algorithm.
    ''' </param>
    ''' <returns>The new node tree.</returns>
    Public Function CreateTree(ByVal GrowthFactor As Double, ByVal SquareLeaves As Boolean, ByVal GroupLimit As Integer) As Node3Tree
      ' The tree keeps a reference to this list, not a copy. RecreateTree's result is ignored, so
      ' for an empty or all-null list the returned tree has no root and its searches and actions
      ' do nothing.
      Dim tree As New Node3Tree(Me)
      tree.RecreateTree(GrowthFactor, SquareLeaves, GroupLimit)
      Return tree
    End Function
#End Region
  End Class
End Namespace
