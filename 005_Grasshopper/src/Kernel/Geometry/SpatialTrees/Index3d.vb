' Pairs a node with a position in its local index list, caching the matching global index, and
' reads the item through the node's global item list. Indices sort by local index within the same
' node, otherwise by node depth, then node center.
Imports System.Diagnostics

Namespace Grasshopper.Kernel.Geometry.SpatialTrees

  <DebuggerDisplay("Global:{GlobalIndex} Local:{LocalIndex} ({Item})")>
  Public Class Index3d(Of T)
    Implements IComparable(Of Index3d(Of T))

    Private ReadOnly m_node As Node3d(Of T)
    Private ReadOnly m_localIndex As Integer
    Private ReadOnly m_globalIndex As Integer

    Public Sub New(ByVal node As Node3d(Of T), ByVal nodeIndex As Integer)
      m_node = node
      m_localIndex = nodeIndex
      ' The global index is read once here, so Item always uses the value captured at
      ' construction.
      m_globalIndex = node.IndicesLocal(nodeIndex)
    End Sub

    Public ReadOnly Property LocalIndex As Integer
      Get
        Return m_localIndex
      End Get
    End Property

    Public ReadOnly Property GlobalIndex As Integer
      Get
        Return m_globalIndex
      End Get
    End Property

    Public ReadOnly Property Node As Node3d(Of T)
      Get
        Return m_node
      End Get
    End Property

    Public ReadOnly Property Item As T
      Get
        Return m_node.ItemsGlobal(GlobalIndex)
      End Get
    End Property

    Public Overloads Function CompareTo(ByVal other As Index3d(Of T)) As Integer Implements IComparable(Of Index3d(Of T)).CompareTo
      If (other Is Nothing) Then Return 1
      If (m_node Is other.m_node) Then
        Return m_localIndex.CompareTo(other.m_localIndex)
      End If

      ' Indices from different nodes with equal depth and equal centers compare as 0, whatever
      ' their local indices.
      Dim result As Integer = m_node.NodeDepth.CompareTo(other.m_node.NodeDepth)
      If (result <> 0) Then Return result

      result = m_node.Center.CompareTo(other.m_node.Center)
      If (result <> 0) Then Return result

      Return 0
    End Function

  End Class

End Namespace
