Namespace Grasshopper.Kernel.Geometry.Delaunay
  ''' <summary>
  ''' Which nodes of a triangulation are joined by an edge: for every node the indices of its
  ''' neighbours, each once, in the order the faces name them.
  ''' </summary>
  Public Class Connectivity
    Private ReadOnly m_connections As List(Of List(Of Integer))

    ''' <summary>
    ''' Collects the edges of the faces. Invalid faces are skipped.
    ''' </summary>
    Public Sub New(ByVal nodeCount As Integer, ByVal faces As IEnumerable(Of Face))
      m_connections = New List(Of List(Of Integer))(nodeCount)
      For i As Integer = 0 To nodeCount - 1
        m_connections.Add(New List(Of Integer))
      Next
      For Each f As Face In faces
        If (f Is Nothing OrElse Not f.IsValid) Then Continue For
        Connect(f.A, f.B)
        Connect(f.B, f.C)
        Connect(f.C, f.A)
      Next
    End Sub
    Private Sub Connect(ByVal a As Integer, ByVal b As Integer)
      If (Not m_connections(a).Contains(b)) Then m_connections(a).Add(b)
      If (Not m_connections(b).Contains(a)) Then m_connections(b).Add(a)
    End Sub

    ''' <summary>
    ''' The neighbours of a node, Nothing for an index outside the triangulation.
    ''' </summary>
    Public Function GetConnections(ByVal index As Integer) As List(Of Integer)
      If (index < 0 OrElse index >= m_connections.Count) Then Return Nothing
      Return m_connections(index)
    End Function
  End Class
End Namespace
