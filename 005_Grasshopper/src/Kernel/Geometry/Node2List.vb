Namespace Grasshopper.Kernel.Geometry
  ''' <summary>
  ''' The planar counterpart of Node3List. Null entries are allowed anywhere in the list; m_sort
  ''' records which order the list is known to be in, and adding a node resets it.
  ''' </summary>
  Public Class Node2List
    Private m_nodes As List(Of Node2)
    Private m_sort As NodeListSort

    ''' <summary>
    ''' List of sort types
    ''' </summary>
    Public Enum NodeListSort
      none
      X
      Y
      Index
    End Enum

    Public Sub New()
      m_nodes = New List(Of Node2)
      m_sort = NodeListSort.none
    End Sub
    ''' <summary>
    ''' Creates a full copy of a node list: each node is copied, null slots stay null.
    ''' </summary>
    Public Sub New(ByVal L As Node2List)
      m_nodes = New List(Of Node2)(L.m_nodes.Count)
      m_sort = L.m_sort
      For Each node As Node2 In L.m_nodes
        m_nodes.Add(If(node Is Nothing, Nothing, New Node2(node)))
      Next
    End Sub

    Public Sub Append(ByVal node As Node2)
      m_nodes.Add(node)
      m_sort = NodeListSort.none
    End Sub

    Default Public Property Item(ByVal i As Integer) As Node2
      Get
        Return m_nodes(i)
      End Get
      Set(value As Node2)
        m_nodes(i) = value
        m_sort = NodeListSort.none
      End Set
    End Property
    Public ReadOnly Property Count As Integer
      Get
        Return m_nodes.Count
      End Get
    End Property

    ''' <summary>
    ''' Sorts the list by X, Y or index, null nodes first. Ties on X are broken by Y and the other
    ''' way round. The list is only re-sorted when the order asked for differs from the known one.
    ''' </summary>
    Public Sub Sort(ByVal type As NodeListSort)
      If (m_sort = type) Then Return
      m_sort = type
      Select Case type
        Case NodeListSort.X
          m_nodes.Sort(Function(A, B) Compare(A, B, Function(n) n.x, Function(n) n.y))
        Case NodeListSort.Y
          m_nodes.Sort(Function(A, B) Compare(A, B, Function(n) n.y, Function(n) n.x))
        Case NodeListSort.Index
          m_nodes.Sort(Function(A, B) Compare(A, B, Function(n) n.tag, Function(n) 0.0))
      End Select
    End Sub
    Private Shared Function Compare(A As Node2, B As Node2, first As Func(Of Node2, Double), second As Func(Of Node2, Double)) As Integer
      If (A Is Nothing) Then Return If(B Is Nothing, 0, -1)
      If (B Is Nothing) Then Return 1
      Dim num As Integer = first(A).CompareTo(first(B))
      If (num <> 0) Then Return num
      Return second(A).CompareTo(second(B))
    End Function

    ''' <summary>
    ''' Sets the tag of every node to its position in the list (null slots counted).
    ''' </summary>
    Public Sub RenumberNodes()
      For i As Integer = 0 To m_nodes.Count - 1
        If (m_nodes(i) IsNot Nothing) Then m_nodes(i).tag = i
      Next
    End Sub
  End Class
End Namespace
