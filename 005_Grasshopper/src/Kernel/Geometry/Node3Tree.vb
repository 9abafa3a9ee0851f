Namespace Grasshopper.Kernel.Geometry
  ''' <summary>
  ''' This is a spatial tree over a Node3List. The list is passed to the leaves when subdividing and
  ''' solving, so reordering, adding or removing nodes afterwards leaves the tree out of step until
  ''' RecreateTree runs again.
  ''' </summary>
  Public Class Node3Tree
    ' Node set to use as values. Never change the order of elements inside the node
    ' list without destroying tree first!
    Protected m_list As Node3List
    Protected m_root As Node3Leaf

    ''' <summary>
    ''' Shapes the tree to form a searchable structure.
    ''' </summary>
    ''' <param name="growthFactor">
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
    ''' <param name="squareLeaves">
    ''' If true, then nodes are not only grouped in the X-Y plane (which is a grid)
    ''' but in the X-Y-Z volume (which forms a cubic grid). Using this variable
    ''' ensures that the "sparse-population" algorithms find exactly N points that
    ''' are less than or equal to Range from a specific location. If false, then the
    ''' ineffective Z-coordinate is ignored, and the more widespread "dense-population"
    ''' algorithms will be called by Node3List class functions.
    ''' </param>
    ''' <param name="groupLimit">
    ''' Normally if a subdivided leaf of the tree contains a huge number of nodes, it
    ''' means that some of the points have the same coordinates or effectively the
    ''' same coordinates (X-Y only or X-Y-Z if you chose to square the leaves). The
    ''' groupLimit establishes a maximum number of nodes that can be in a single leaf
    ''' already, and is there to prevent subdivision of leaves that already meet this
    ''' criterion. Setting this number too high means that you could potentially have
    ''' an N^2 search if your node set has a lot of doubles or redundant references.
    ''' Setting this number too low will result in a much larger tree and more
    ''' time-intensive createTree algorithm.
    ''' </param>
    ''' <returns>true if the createTree method was successful - false otherwise.</returns>
    Public Function RecreateTree(ByVal growthFactor As Double, ByVal squareLeaves As Boolean, ByVal groupLimit As Integer) As Boolean
      If (Me.m_list Is Nothing) Then
        Return False
      End If
      If (Me.m_list.Count = 0) Then
        Return False
      End If
      ' A zero or negative limit is treated as 1 rather than rejected.
      If (groupLimit < 1) Then
        groupLimit = 1
      End If
      ' BoundingBox replaces these starting values whenever it returns True.
      Dim x0 As Double = Double.MaxValue
      Dim x1 As Double = Double.MinValue
      Dim y0 As Double = Double.MaxValue
      Dim y1 As Double = Double.MinValue
      Dim z0 As Double = Double.MaxValue
      Dim z1 As Double = Double.MinValue
      ' This fails for a list of only null slots. A False return from any check leaves an earlier
      ' root, if any, in place.
      If (Not Me.m_list.BoundingBox(growthFactor, squareLeaves, x0, x1, y0, y1, z0, z1)) Then
        Return False
      End If
      ' squareLeaves shapes only the root box here and is not passed on to SubDivide.
      Me.m_root = New Node3Leaf(x0, x1, y0, y1, z0, z1)
      Me.m_root.SubDivide(Me.m_list, Nothing, groupLimit)
      Return True
    End Function
    ''' <summary>
    ''' Perform an action on the Node tree.
    ''' </summary>
    Public Sub PerformAction(ByVal func As Node3Leaf.LeafAction, ByVal call_on_empty_leaves As Boolean)
      ' This does nothing until RecreateTree has succeeded once.
      If (Me.m_root IsNot Nothing) Then
        Me.m_root.PerformLeafAction(func, call_on_empty_leaves)
      End If
    End Sub
    ''' <summary>
    ''' Perform an action on the Node tree.
    ''' </summary>
    Public Sub PerformAction(ByVal func As Node3Leaf.ILeafAction, ByVal call_on_empty_leaves As Boolean)
      If (Me.m_root IsNot Nothing) Then
        Me.m_root.PerformLeafAction(func, call_on_empty_leaves)
      End If
    End Sub
    ''' <summary>
    ''' Gets the root leaf of the tree.
    ''' </summary>
    Public ReadOnly Property Root As Node3Leaf
      Get
        Return Me.m_root
      End Get
    End Property
    ''' <summary>
    ''' Solves proximity for a prox-item.
    ''' </summary>
    Public Sub SolveProximity(ByVal prox As Node3Proximity)
      If (Me.m_root IsNot Nothing) Then
        ' The list the tree was built from is passed down with the request.
        Me.m_root.SolveProximity(Me.m_list, prox)
      End If
    End Sub

    ''' <summary>
    ''' No list is set, so RecreateTree returns False and the tree stays empty.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal owner As Node3List)
      Me.m_list = owner
    End Sub
  End Class
End Namespace
