' Builds and queries an octree over a Node3List: each leaf is an axis-aligned box that either
' holds indices into that list or splits into up to eight child boxes. SubDivide fills the tree
' from the root down, passing the parent's index list to each child in turn so that each index
' inside the box ends up in one leaf, and TrimSubLeafs drops children that received nothing.
' RemoveNode edits leaf lists in place, and PerformLeafAction walks the tree with a callback.
' SolveProximity runs a nearest-neighbour search that prunes boxes by their minimum and maximum
' distance to the start node, against the sorted results and worst distance held by a
' Node3Proximity.
Namespace Grasshopper.Kernel.Geometry
  ''' <summary>
  ''' Represents and manipulates a Leaf of a Voronoi tree.
  ''' </summary>
  Public Class Node3Leaf

#Region "Interfaces"
    ''' <summary>
    ''' Result returned by a leaf callback; Abort only stops the descent into the children of the
    ''' leaf just visited, while its siblings and the rest of the tree are still walked.
    ''' </summary>
    Public Enum VorLeafRecursionResult As Integer
      [Continue] = 0
      Abort = -1
    End Enum
    ''' <summary>
    ''' Delegate and interface forms of the same per-leaf callback, each accepted by its own
    ''' PerformLeafAction overload.
    ''' </summary>
    Public Delegate Function LeafAction(Leaf As Node3Leaf) As VorLeafRecursionResult
    Public Interface ILeafAction
      Function LeafAction(Leaf As Node3Leaf) As VorLeafRecursionResult
    End Interface
#End Region

    ''' <summary>
    ''' Leaves all six bounds at zero, so the box has zero diagonal and SubDivide will never split
    ''' it.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Bounds are inclusive; if a minimum exceeds its maximum, Contains rejects every point on that
    ''' axis.
    ''' </summary>
    Public Sub New(ByVal x0 As Double, ByVal x1 As Double, ByVal y0 As Double, ByVal y1 As Double, ByVal z0 As Double, ByVal z1 As Double)
      m_x0 = x0
      m_x1 = x1
      m_y0 = y0
      m_y1 = y1
      m_z0 = z0
      m_z1 = z1
    End Sub

#Region "members"
    ''' <summary>
    ''' Indices into the Node3List passed to SubDivide, not the nodes themselves; Nothing on split
    ''' leaves and on leaves that received no points.
    ''' </summary>
    Private m_nodes As List(Of Integer)
    Protected m_x0 As Double
    Protected m_x1 As Double
    Protected m_y0 As Double
    Protected m_y1 As Double
    Protected m_z0 As Double
    Protected m_z1 As Double
    ''' <summary>
    ''' Children in octant order set by CreateSubLeafs; Nothing when unsplit or trimmed away.
    ''' </summary>
    Protected m_A As Node3Leaf = Nothing
    Protected m_B As Node3Leaf = Nothing
    Protected m_C As Node3Leaf = Nothing
    Protected m_D As Node3Leaf = Nothing
    Protected m_E As Node3Leaf = Nothing
    Protected m_F As Node3Leaf = Nothing
    Protected m_G As Node3Leaf = Nothing
    Protected m_H As Node3Leaf = Nothing
#End Region

    ''' <summary>
    ''' Creates a deep duplicate of another instance.
    ''' </summary>
    ''' <param name="other">Instance to copy.</param>
    Public Sub New(other As Node3Leaf)
      ' Deep copy: the index list and each child are cloned recursively, but the indices still
      ' refer to the same Node3List.
      If other Is Nothing Then Throw New ArgumentNullException("other")

      m_x0 = other.m_x0
      m_x1 = other.m_x1
      m_y0 = other.m_y0
      m_y1 = other.m_y1
      m_z0 = other.m_z0
      m_z1 = other.m_z1

      If other.m_nodes IsNot Nothing Then
        m_nodes = New List(Of Integer)()
        m_nodes.AddRange(other.m_nodes)
      End If

      If other.m_A IsNot Nothing Then m_A = New Node3Leaf(other.m_A)
      If other.m_B IsNot Nothing Then m_B = New Node3Leaf(other.m_B)
      If other.m_C IsNot Nothing Then m_C = New Node3Leaf(other.m_C)
      If other.m_D IsNot Nothing Then m_D = New Node3Leaf(other.m_D)
      If other.m_E IsNot Nothing Then m_E = New Node3Leaf(other.m_E)
      If other.m_F IsNot Nothing Then m_F = New Node3Leaf(other.m_F)
      If other.m_G IsNot Nothing Then m_G = New Node3Leaf(other.m_G)
      If other.m_H IsNot Nothing Then m_H = New Node3Leaf(other.m_H)
    End Sub

    ''' <summary>
    ''' Gets the list of nodes in this leaf, or Nothing.
    ''' </summary>
    Public ReadOnly Property Nodes() As List(Of Integer)
      Get
        ' Returns the live list, so callers that modify it change the tree.
        Return m_nodes
      End Get
    End Property

    ''' <summary>
    ''' Rebuilds this leaf from scratch, discarding any earlier children. With no subset (the root
    ''' call) every index in nodes is taken without a containment test. Otherwise the caller's
    ''' subset list is consumed in place: contained indices move into this leaf and the rest stay
    ''' for the next sibling.
    ''' </summary>
    Public Sub SubDivide(nodes As Node3List, index_subset As List(Of Integer), group_limit As Integer)
      m_nodes = New List(Of Integer)(nodes.Count)
      m_A = Nothing
      m_B = Nothing
      m_C = Nothing
      m_D = Nothing
      m_E = Nothing
      m_F = Nothing
      m_G = Nothing
      m_H = Nothing

      If index_subset Is Nothing Then
        For i As Integer = 0 To nodes.Count - 1
          m_nodes.Add(i)
        Next
      Else
        Dim count As Integer = 0
        For i As Integer = 0 To index_subset.Count - 1
          Dim ni As Integer = index_subset(i)
          Dim n As Node3 = nodes(ni)
          ' Null entries are neither kept here nor written back, so they drop out of the subset
          ' entirely.
          If n IsNot Nothing Then
            If Contains(n.x, n.y, n.z) Then
              m_nodes.Add(ni)
            Else
              ' Compacts the unclaimed indices to the front of the caller's list; count is how
              ' many remain. Because Contains is inclusive, a point on a shared face is claimed by
              ' the first sibling in A..H order and never reaches the later ones.
              index_subset(count) = ni
              count += 1
            End If
          End If
        Next
        ' Example: subset of 10 indices, 3 inside this box, so count = 7 and the last 3 slots are
        ' removed.
        If count < index_subset.Count Then
          If count = 0 Then
            index_subset.Clear()
          Else
            index_subset.RemoveRange(count, index_subset.Count - count)
          End If
        End If
      End If

      ' Squared diagonal length; the 1e-8 threshold equals a diagonal of 1e-4, which stops endless
      ' splitting when more than group_limit points coincide.
      Dim diagonal As Double = (m_x1 - m_x0) * (m_x1 - m_x0) + (m_y1 - m_y0) * (m_y1 - m_y0) + (m_z1 - m_z0) * (m_z1 - m_z0)
      If Me.m_nodes.Count > group_limit AndAlso diagonal > 0.00000001 Then
        CreateSubLeafs()
        ' Each child receives this leaf's own list and removes what it claims, so the eight calls
        ' must run in sequence; once all eight have run the list is expected to be empty.
        m_A.SubDivide(nodes, Me.m_nodes, group_limit)
        m_B.SubDivide(nodes, Me.m_nodes, group_limit)
        m_C.SubDivide(nodes, Me.m_nodes, group_limit)
        m_D.SubDivide(nodes, Me.m_nodes, group_limit)
        m_E.SubDivide(nodes, Me.m_nodes, group_limit)
        m_F.SubDivide(nodes, Me.m_nodes, group_limit)
        m_G.SubDivide(nodes, Me.m_nodes, group_limit)
        m_H.SubDivide(nodes, Me.m_nodes, group_limit)
        TrimSubLeafs()
        m_nodes = Nothing 'All nodes delegated to subleafs
      ElseIf Me.m_nodes.Count = 0 Then
        m_nodes = Nothing 'Do not keep empty nodes
      Else
        m_nodes.TrimExcess() 'Trim the group.
      End If
    End Sub

    ''' <summary>
    ''' Linear search by tag with no spatial pruning, so every leaf may be visited. Only the first
    ''' match is removed, and the emptied leaf stays in the tree until TrimExcess is called.
    ''' </summary>
    Public Function RemoveNode(nodes As Node3List, nodeTag As Integer) As Boolean
      If Not (Me.m_nodes Is Nothing) Then
        For i As Integer = 0 To Me.m_nodes.Count - 1
          If nodes(m_nodes(i)).tag = nodeTag Then
            Me.m_nodes.RemoveAt(i)
            Return True
          End If
        Next
      End If

      If (m_A IsNot Nothing) AndAlso m_A.RemoveNode(nodes, nodeTag) Then
        Return True
      End If
      If (m_B IsNot Nothing) AndAlso m_B.RemoveNode(nodes, nodeTag) Then
        Return True
      End If
      If (m_C IsNot Nothing) AndAlso m_C.RemoveNode(nodes, nodeTag) Then
        Return True
      End If
      If (m_D IsNot Nothing) AndAlso m_D.RemoveNode(nodes, nodeTag) Then
        Return True
      End If
      If (m_E IsNot Nothing) AndAlso m_E.RemoveNode(nodes, nodeTag) Then
        Return True
      End If
      If (m_F IsNot Nothing) AndAlso m_F.RemoveNode(nodes, nodeTag) Then
        Return True
      End If
      If (m_G IsNot Nothing) AndAlso m_G.RemoveNode(nodes, nodeTag) Then
        Return True
      End If
      If (m_H IsNot Nothing) AndAlso m_H.RemoveNode(nodes, nodeTag) Then
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Same search, but matches by reference and skips any box that cannot contain the node. A
    ''' point on a shared face lies in several children, which is why each child is still tried in
    ''' turn.
    ''' </summary>
    Public Function RemoveNode(nodes As Node3List, node As Node3) As Boolean
      If Not Contains(node.x, node.y, node.z) Then
        Return False
      End If

      If Not (Me.m_nodes Is Nothing) Then
        For i As Integer = 0 To Me.m_nodes.Count - 1
          If nodes(m_nodes(i)) Is node Then
            Me.m_nodes.RemoveAt(i)
            Return True
          End If
        Next
      End If

      If (m_A IsNot Nothing) AndAlso m_A.RemoveNode(nodes, node) Then
        Return True
      End If
      If (m_B IsNot Nothing) AndAlso m_B.RemoveNode(nodes, node) Then
        Return True
      End If
      If (m_C IsNot Nothing) AndAlso m_C.RemoveNode(nodes, node) Then
        Return True
      End If
      If (m_D IsNot Nothing) AndAlso m_D.RemoveNode(nodes, node) Then
        Return True
      End If
      If (m_E IsNot Nothing) AndAlso m_E.RemoveNode(nodes, node) Then
        Return True
      End If
      If (m_F IsNot Nothing) AndAlso m_F.RemoveNode(nodes, node) Then
        Return True
      End If
      If (m_G IsNot Nothing) AndAlso m_G.RemoveNode(nodes, node) Then
        Return True
      End If
      If (m_H IsNot Nothing) AndAlso m_H.RemoveNode(nodes, node) Then
        Return True
      End If
      Return False
    End Function

    Private Sub CreateSubLeafs()
      ' Octants: A to D cover the low z half and E to H the high z half, each going low x/low y,
      ' high x/low y, high x/high y, low x/high y. SolveProximity's visiting orders depend on this
      ' layout.
      Dim mx As Double = Me.x_mid
      Dim my As Double = Me.y_mid
      Dim mz As Double = Me.z_mid
      m_A = New Node3Leaf(m_x0, mx, m_y0, my, m_z0, mz)
      m_B = New Node3Leaf(mx, m_x1, m_y0, my, m_z0, mz)
      m_C = New Node3Leaf(mx, m_x1, my, m_y1, m_z0, mz)
      m_D = New Node3Leaf(m_x0, mx, my, m_y1, m_z0, mz)
      m_E = New Node3Leaf(m_x0, mx, m_y0, my, mz, m_z1)
      m_F = New Node3Leaf(mx, m_x1, m_y0, my, mz, m_z1)
      m_G = New Node3Leaf(mx, m_x1, my, m_y1, mz, m_z1)
      m_H = New Node3Leaf(m_x0, mx, my, m_y1, mz, m_z1)
    End Sub

    ''' <summary>
    ''' Trims all excess capacity from the node collection and subleaves.
    ''' </summary>
    Public Sub TrimExcess()
      ' An empty list is released rather than trimmed, which matches what SubDivide leaves behind.
      If m_nodes IsNot Nothing Then
        If m_nodes.Count = 0 Then
          m_nodes = Nothing
        Else
          m_nodes.TrimExcess()
        End If
      End If

      ' Children are pruned before they trim themselves, so a child that only becomes empty during
      ' its own trim stays until the next call.
      TrimSubLeafs()
      If m_A IsNot Nothing Then m_A.TrimExcess()
      If m_B IsNot Nothing Then m_B.TrimExcess()
      If m_C IsNot Nothing Then m_C.TrimExcess()
      If m_D IsNot Nothing Then m_D.TrimExcess()
      If m_E IsNot Nothing Then m_E.TrimExcess()
      If m_F IsNot Nothing Then m_F.TrimExcess()
      If m_G IsNot Nothing Then m_G.TrimExcess()
      If m_H IsNot Nothing Then m_H.TrimExcess()
    End Sub
    ''' <summary>
    ''' Looks one level down only: a child is dropped when it has no children and no points, and a
    ''' child whose own children are all empty is kept.
    ''' </summary>
    Private Sub TrimSubLeafs()
      If m_A IsNot Nothing Then
        If m_A.SubLeafCount = 0 Then
          If m_A.Nodes Is Nothing OrElse m_A.Nodes.Count = 0 Then
            m_A = Nothing
          End If
        End If
      End If
      If m_B IsNot Nothing Then
        If m_B.SubLeafCount = 0 Then
          If m_B.Nodes Is Nothing OrElse m_B.Nodes.Count = 0 Then
            m_B = Nothing
          End If
        End If
      End If
      If m_C IsNot Nothing Then
        If m_C.SubLeafCount = 0 Then
          If m_C.Nodes Is Nothing OrElse m_C.Nodes.Count = 0 Then
            m_C = Nothing
          End If
        End If
      End If
      If m_D IsNot Nothing Then
        If m_D.SubLeafCount = 0 Then
          If m_D.Nodes Is Nothing OrElse m_D.Nodes.Count = 0 Then
            m_D = Nothing
          End If
        End If
      End If
      If m_E IsNot Nothing Then
        If m_E.SubLeafCount = 0 Then
          If m_E.Nodes Is Nothing OrElse m_E.Nodes.Count = 0 Then
            m_E = Nothing
          End If
        End If
      End If
      If m_F IsNot Nothing Then
        If m_F.SubLeafCount = 0 Then
          If m_F.Nodes Is Nothing OrElse m_F.Nodes.Count = 0 Then
            m_F = Nothing
          End If
        End If
      End If
      If m_G IsNot Nothing Then
        If m_G.SubLeafCount = 0 Then
          If m_G.Nodes Is Nothing OrElse m_G.Nodes.Count = 0 Then
            m_G = Nothing
          End If
        End If
      End If
      If m_H IsNot Nothing Then
        If m_H.SubLeafCount = 0 Then
          If m_H.Nodes Is Nothing OrElse m_H.Nodes.Count = 0 Then
            m_H = Nothing
          End If
        End If
      End If
    End Sub

    Public ReadOnly Property x_min() As Double
      Get
        Return m_x0
      End Get
    End Property
    Public ReadOnly Property x_max() As Double
      Get
        Return m_x1
      End Get
    End Property
    Public ReadOnly Property y_min() As Double
      Get
        Return m_y0
      End Get
    End Property
    Public ReadOnly Property y_max() As Double
      Get
        Return m_y1
      End Get
    End Property
    Public ReadOnly Property z_min() As Double
      Get
        Return m_z0
      End Get
    End Property
    Public ReadOnly Property z_max() As Double
      Get
        Return m_z1
      End Get
    End Property

    ''' <summary>
    ''' Midpoints that CreateSubLeafs splits on and that SolveProximity compares against. A
    ''' coordinate exactly on the midpoint is treated as the high side there.
    ''' </summary>
    Public ReadOnly Property x_mid() As Double
      Get
        Return 0.5 * (m_x0 + m_x1)
      End Get
    End Property
    Public ReadOnly Property y_mid() As Double
      Get
        Return 0.5 * (m_y0 + m_y1)
      End Get
    End Property
    Public ReadOnly Property z_mid() As Double
      Get
        Return 0.5 * (m_z0 + m_z1)
      End Get
    End Property

    Public ReadOnly Property A() As Node3Leaf
      Get
        Return m_A
      End Get
    End Property
    Public ReadOnly Property B() As Node3Leaf
      Get
        Return m_B
      End Get
    End Property
    Public ReadOnly Property C() As Node3Leaf
      Get
        Return m_C
      End Get
    End Property
    Public ReadOnly Property D() As Node3Leaf
      Get
        Return m_D
      End Get
    End Property
    Public ReadOnly Property E() As Node3Leaf
      Get
        Return m_E
      End Get
    End Property
    Public ReadOnly Property F() As Node3Leaf
      Get
        Return m_F
      End Get
    End Property
    Public ReadOnly Property G() As Node3Leaf
      Get
        Return m_G
      End Get
    End Property
    Public ReadOnly Property H() As Node3Leaf
      Get
        Return m_H
      End Get
    End Property
    ''' <summary>
    ''' Gets the number of non-null sub leaves.
    ''' </summary>
    Public ReadOnly Property SubLeafCount() As Integer
      Get
        Dim leafCount As Integer = 0
        If m_A IsNot Nothing Then leafCount += 1
        If m_B IsNot Nothing Then leafCount += 1
        If m_C IsNot Nothing Then leafCount += 1
        If m_D IsNot Nothing Then leafCount += 1
        If m_E IsNot Nothing Then leafCount += 1
        If m_F IsNot Nothing Then leafCount += 1
        If m_G IsNot Nothing Then leafCount += 1
        If m_H IsNot Nothing Then leafCount += 1
        Return leafCount
      End Get
    End Property

    ''' <summary>
    ''' Inclusive on every face, so a point on a split plane is inside both neighbouring children.
    ''' </summary>
    Public Function Contains(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Boolean
      If x < m_x0 OrElse x > m_x1 Then Return False
      If y < m_y0 OrElse y > m_y1 Then Return False
      If z < m_z0 OrElse z > m_z1 Then Return False
      Return True
    End Function

    Public Function MinimumDistance(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
      Return Math.Sqrt(MinimumDistanceSquared(x, y, z))
    End Function
    ''' <summary>
    ''' Distance from the point to the nearest point of the box, clamped per axis; zero when inside.
    ''' Example: box [0,1]³ and point (2, 0.5, -1) give dx=1, dy=0, dz=1, so the result is 2.
    ''' </summary>
    Public Function MinimumDistanceSquared(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
      Dim dx As Double = 0.0, dy As Double = 0.0, dz As Double = 0.0

      If x < m_x0 Then
        dx = m_x0 - x
      ElseIf x > m_x1 Then
        dx = x - m_x1
      End If
      If y < m_y0 Then
        dy = m_y0 - y
      ElseIf y > m_y1 Then
        dy = y - m_y1
      End If
      If z < m_z0 Then
        dz = m_z0 - z
      ElseIf z > m_z1 Then
        dz = z - m_z1
      End If

      Return dx * dx + dy * dy + dz * dz
    End Function


    Public Function MaximumDistance(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
      Return Math.Sqrt(MaximumDistanceSquared(x, y, z))
    End Function
    ''' <summary>
    ''' Squared distance to the farthest corner: on each axis the opposite face is taken from
    ''' whichever side of the midpoint the point lies. A coordinate exactly on the midpoint keeps
    ''' the half-extent preset below. Example: box [0,2]³ and point (0.5, 1, 3) give dx=1.5, dy=1,
    ''' dz=3, so the result is 12.25.
    ''' </summary>
    Public Function MaximumDistanceSquared(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
      Dim mx As Double = Me.x_mid
      Dim my As Double = Me.y_mid
      Dim mz As Double = Me.z_mid
      Dim dx As Double = mx - x_min
      Dim dy As Double = my - y_min
      Dim dz As Double = mz - z_min

      If x < mx Then
        dx = m_x1 - x
      ElseIf x > mx Then
        dx = x - m_x0
      End If
      If y < my Then
        dy = m_y1 - y
      ElseIf y > my Then
        dy = y - m_y0
      End If
      If z < mz Then
        dz = m_z1 - z
      ElseIf z > mz Then
        dz = z - m_z0
      End If

      Return dx * dx + dy * dy + dz * dz
    End Function

    ''' <summary>
    ''' Pre-order walk. With call_on_empty_leaves False, split or empty leaves are not passed to
    ''' func, but their children are still visited.
    ''' </summary>
    Public Sub PerformLeafAction(ByVal func As LeafAction, call_on_empty_leaves As Boolean)
      If call_on_empty_leaves Then
        If func(Me) = VorLeafRecursionResult.Abort Then
          Return
        End If
      Else
        If m_nodes IsNot Nothing AndAlso m_nodes.Count > 0 Then
          If func(Me) = VorLeafRecursionResult.Abort Then
            Return
          End If
        End If
      End If
      If m_A IsNot Nothing Then m_A.PerformLeafAction(func, call_on_empty_leaves)
      If m_B IsNot Nothing Then m_B.PerformLeafAction(func, call_on_empty_leaves)
      If m_C IsNot Nothing Then m_C.PerformLeafAction(func, call_on_empty_leaves)
      If m_D IsNot Nothing Then m_D.PerformLeafAction(func, call_on_empty_leaves)
      If m_E IsNot Nothing Then m_E.PerformLeafAction(func, call_on_empty_leaves)
      If m_F IsNot Nothing Then m_F.PerformLeafAction(func, call_on_empty_leaves)
      If m_G IsNot Nothing Then m_G.PerformLeafAction(func, call_on_empty_leaves)
      If m_H IsNot Nothing Then m_H.PerformLeafAction(func, call_on_empty_leaves)
    End Sub
    Public Sub PerformLeafAction(ByVal func As ILeafAction, call_on_empty_leaves As Boolean)
      If call_on_empty_leaves Then
        If func.LeafAction(Me) = VorLeafRecursionResult.Abort Then
          Return
        End If
      Else
        If m_nodes IsNot Nothing AndAlso m_nodes.Count > 0 Then
          If func.LeafAction(Me) = VorLeafRecursionResult.Abort Then
            Return
          End If
        End If
      End If
      If m_A IsNot Nothing Then m_A.PerformLeafAction(func, call_on_empty_leaves)
      If m_B IsNot Nothing Then m_B.PerformLeafAction(func, call_on_empty_leaves)
      If m_C IsNot Nothing Then m_C.PerformLeafAction(func, call_on_empty_leaves)
      If m_D IsNot Nothing Then m_D.PerformLeafAction(func, call_on_empty_leaves)
      If m_E IsNot Nothing Then m_E.PerformLeafAction(func, call_on_empty_leaves)
      If m_F IsNot Nothing Then m_F.PerformLeafAction(func, call_on_empty_leaves)
      If m_G IsNot Nothing Then m_G.PerformLeafAction(func, call_on_empty_leaves)
      If m_H IsNot Nothing Then m_H.PerformLeafAction(func, call_on_empty_leaves)
    End Sub

    ''' <summary>
    ''' Recursive nearest-neighbour search that feeds candidate indices to prox.RegisterNode, which
    ''' applies the exact distance, radius and start-index tests and keeps the best results sorted.
    ''' </summary>
    Public Sub SolveProximity(ByVal nodes As Node3List, ByVal prox As Node3Proximity)
      Dim d0 As Double, d1 As Double
      ' d1 is the worst stored squared distance; it stays Double.MaxValue until all result slots
      ' are filled, so pruning by it only starts once prox is full.
      prox.DistanceRange(d0, d1)

      ' get smallest and longest distances
      Dim dd0 As Double = MinimumDistanceSquared(prox.Start.x, prox.Start.y, prox.Start.z)
      ' Skips the box when even its nearest point cannot beat the current worst result.
      If dd0 >= d1 Then Return ' smallest distance is worse than we already have
      If dd0 > prox.MaxSearchRadiusSquared Then Return ' no points in this leaf are within search radius
      Dim dd1 As Double = MaximumDistanceSquared(prox.Start.x, prox.Start.y, prox.Start.z)
      ' Skips the box when even its farthest corner lies within the minimum radius.
      If dd1 <= prox.MinSearchRadiusSquared Then Return 'largest distance is not worse enough

      ' search leafs
      If m_nodes Is Nothing Then
        ' check children
        Dim m(7) As Node3Leaf

        ' Children are ordered to visit first the octant holding the start, then the three sharing
        ' a face with it, then the three sharing an edge, and last the opposite one. For a start
        ' in the low x/y/z octant this gives A, then B, D, E, then C, H, F, then G. Near octants
        ' fill prox first, so d1 shrinks early and more distant boxes are pruned.
        If prox.Start.x < Me.x_mid Then
          If prox.Start.y < Me.y_mid Then
            If prox.Start.z < Me.z_mid Then
              m = {Me.A, Me.B, Me.D, Me.E, Me.C, Me.H, Me.F, Me.G}
            Else
              m = {Me.E, Me.H, Me.F, Me.A, Me.D, Me.B, Me.G, Me.C}
            End If
          Else
            If prox.Start.z < Me.z_mid Then
              m = {Me.D, Me.A, Me.C, Me.H, Me.E, Me.G, Me.B, Me.F}
            Else
              m = {Me.H, Me.D, Me.E, Me.G, Me.A, Me.C, Me.F, Me.B}
            End If
          End If
        Else
          If prox.Start.y < Me.y_mid Then
            If prox.Start.z < Me.z_mid Then
              m = {Me.B, Me.A, Me.C, Me.F, Me.D, Me.E, Me.G, Me.H}
            Else
              m = {Me.F, Me.B, Me.E, Me.G, Me.A, Me.C, Me.H, Me.D}
            End If
          Else
            If prox.Start.z < Me.z_mid Then
              m = {Me.C, Me.B, Me.D, Me.G, Me.A, Me.H, Me.F, Me.E}
            Else
              m = {Me.G, Me.C, Me.H, Me.F, Me.B, Me.D, Me.E, Me.A}
            End If
          End If
        End If

        For j As Integer = 0 To m.Length - 1
          ' Trimmed children are Nothing in the array and are skipped.
          If Not m(j) Is Nothing Then m(j).SolveProximity(nodes, prox)
        Next
      Else
        ' check points in leaf ------------------------------------------------------
        For i As Integer = 0 To m_nodes.Count - 1
          ' Passes the original Node3List index so results can be mapped back.
          prox.RegisterNode(nodes(m_nodes(i)), m_nodes(i))
        Next
      End If
    End Sub

  End Class
End Namespace
