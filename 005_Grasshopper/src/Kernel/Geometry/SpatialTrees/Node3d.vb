Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Geometry.SpatialTrees

  ''' <summary>
  ''' A node of a 3D spatial tree (an octree). The root holds every item of the shared item list;
  ''' a node with more items than the limit splits into up to eight children, one per octant
  ''' around its split point, and keeps none itself. The split point is the mean of the node's
  ''' items when the subdivision is weighted (the default), else the centre of its box.
  ''' </summary>
  Public Class Node3d(Of T)

    Private ReadOnly m_data As Data3d(Of T)
    Private ReadOnly m_depth As Integer
    Private m_box As BoundingBox
    Private ReadOnly m_indices As List(Of Integer)
    Private ReadOnly m_children As New List(Of Node3d(Of T))

    ''' <summary>
    ''' Builds the tree of the items, at most limit items in a leaf (coincident items stay together).
    ''' </summary>
    Public Sub New(ByVal converter As Coordinates3d(Of T), ByVal items As List(Of T), ByVal limit As Integer)
      Me.New(New Data3d(Of T)(converter, items, limit), 0, Enumerable.Range(0, If(items Is Nothing, 0, items.Count)).ToList())
    End Sub
    Private Sub New(ByVal data As Data3d(Of T), ByVal depth As Integer, ByVal indices As List(Of Integer))
      m_data = data
      m_depth = depth
      m_indices = indices
      m_box = BoundingBox.Empty
      For Each index As Integer In indices
        m_box.Union(Coordinates(index))
      Next
      Subdivide()
    End Sub

    Private Function Coordinates(ByVal index As Integer) As Point3d
      Dim x, y, z As Double
      m_data.m_converter(m_data.m_items(index), x, y, z)
      Return New Point3d(x, y, z)
    End Function

    Private Sub Subdivide()
      If (m_indices.Count <= m_data.m_limit) Then Return
      Dim split As Point3d = m_box.Center
      If (m_data.WeightedSubdivision) Then
        split = Point3d.Origin
        For Each index As Integer In m_indices
          split += Coordinates(index)
        Next
        split /= m_indices.Count
      End If

      Dim octants(7) As List(Of Integer)
      For Each index As Integer In m_indices
        Dim pt As Point3d = Coordinates(index)
        Dim octant As Integer = If(pt.X > split.X, 1, 0) + If(pt.Y > split.Y, 2, 0) + If(pt.Z > split.Z, 4, 0)
        If (octants(octant) Is Nothing) Then octants(octant) = New List(Of Integer)
        octants(octant).Add(index)
      Next
      ' All items in one octant cannot be split further (they coincide).
      If (octants.Count(Function(o) o IsNot Nothing) < 2) Then Return

      For Each octant As List(Of Integer) In octants
        If (octant IsNot Nothing) Then m_children.Add(New Node3d(Of T)(m_data, m_depth + 1, octant))
      Next
      m_indices.Clear()
    End Sub

    ''' <summary>The global indices of the items in this node (none in a node that has children).</summary>
    Public ReadOnly Property IndicesLocal As List(Of Integer)
      Get
        Return m_indices
      End Get
    End Property
    ''' <summary>Every item of the tree.</summary>
    Public ReadOnly Property ItemsGlobal As List(Of T)
      Get
        Return m_data.m_items
      End Get
    End Property
    Public ReadOnly Property NodeDepth As Integer
      Get
        Return m_depth
      End Get
    End Property
    ''' <summary>The centre of the box around the node's items.</summary>
    Public ReadOnly Property Center As Point3d
      Get
        Return m_box.Center
      End Get
    End Property
    Public ReadOnly Property Children As List(Of Node3d(Of T))
      Get
        Return m_children
      End Get
    End Property

    ''' <summary>
    ''' The items of this node and the nodes below it that pass the validation (all of them when
    ''' it is Nothing), sorted by depth, node centre and local index.
    ''' </summary>
    Public Function Find(ByVal filter As Validation3d(Of T)) As List(Of Index3d(Of T))
      Dim found As New List(Of Index3d(Of T))
      Collect(filter, found)
      found.Sort()
      Return found
    End Function
    Private Sub Collect(ByVal filter As Validation3d(Of T), ByVal found As List(Of Index3d(Of T)))
      For i As Integer = 0 To m_indices.Count - 1
        If (filter Is Nothing OrElse filter(m_data.m_items(m_indices(i)), m_indices(i), Me)) Then found.Add(New Index3d(Of T)(Me, i))
      Next
      For Each child As Node3d(Of T) In m_children
        child.Collect(filter, found)
      Next
    End Sub

  End Class

End Namespace
