' A handle that points to one element of a Tree3d node by its position in the element list. Item
' and DeleteItem both check the node, the list and the index range first, and return Nothing or
' False for a stale handle.
Namespace Grasshopper.Kernel.Geometry
  Public Class Tree3dIndex(Of T)

    Friend Sub New()
    End Sub

    Dim m_node As Tree3d(Of T)
    Dim m_index As Integer = -1

    Friend Property Index() As Integer
      Get
        Return m_index
      End Get
      Set(ByVal value As Integer)
        m_index = value
      End Set
    End Property
    Friend Property Node() As Tree3d(Of T)
      Get
        Return m_node
      End Get
      Set(ByVal value As Tree3d(Of T))
        m_node = value
      End Set
    End Property

    Public ReadOnly Property Item() As T
      Get
        If m_node Is Nothing Then Return Nothing
        If m_node.Elements Is Nothing Then Return Nothing
        If m_index < 0 Then Return Nothing
        If m_index > m_node.Elements.Count - 1 Then Return Nothing

        Return m_node.Elements(m_index)
      End Get
    End Property

    Public Function DeleteItem() As Boolean
      If m_node Is Nothing Then Return False
      If m_node.Elements Is Nothing Then Return False
      If m_index < 0 Then Return False
      If m_index > m_node.Elements.Count - 1 Then Return False

      ' Removing the only element sets the node's list to Nothing rather than leaving it empty.
      ' The index is not updated: with [a, b, c] and index 1, deleting b makes Item return c.
      If m_node.Elements.Count = 1 Then
        m_node.m_elements = Nothing
      Else
        m_node.Elements.RemoveAt(m_index)
      End If


      Return True
    End Function

  End Class

End Namespace
