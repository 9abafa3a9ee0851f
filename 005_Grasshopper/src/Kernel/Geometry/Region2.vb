' Tests whether a 2D point lies inside a closed polygon given by its nodes. The constructor copies
' the nodes and caches their axis-aligned bounds. Contains first rejects points outside those
' bounds, then casts a ray and counts edge crossings.
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Geometry
  Public Class Region2

    Private m_nodes As New List(Of Node2)
    Private x0 As Double
    Private x1 As Double
    Private y0 As Double
    Private y1 As Double

    Public Sub New(nodes As IEnumerable(Of Node2))
      m_nodes.AddRange(nodes)

      ' Seeds the bounds at the extremes so the first node sets them. With no nodes they stay
      ' inverted, and Contains returns False at its first check for ordinary points.
      x0 = Double.MaxValue
      x1 = Double.MinValue
      y0 = Double.MaxValue
      y1 = Double.MinValue
      For i As Integer = 0 To m_nodes.Count - 1
        x0 = Math.Min(x0, m_nodes(i).x)
        x1 = Math.Max(x1, m_nodes(i).x)
        y0 = Math.Min(y0, m_nodes(i).y)
        y1 = Math.Max(y1, m_nodes(i).y)
      Next
    End Sub

    Public Function Contains(node As Node2) As Boolean
      If node.x < x0 Then Return False
      If node.x > x1 Then Return False
      If node.y < y0 Then Return False
      If node.y > y1 Then Return False

      ' Casts a vertical test line from the node; only intersections with a >= 0 and b in [0, 1)
      ' are counted, so a vertex shared by two edges counts once.
      Dim test As New Line2(node, New Node2(node.x, node.y + 10))
      Dim c As Integer = 0
      For i As Integer = 0 To m_nodes.Count - 1
        ' Mod closes the polygon: with 4 nodes, i = 3 pairs node 3 with node 0.
        Dim edge As New Line2(m_nodes(i), m_nodes((i + 1) Mod m_nodes.Count))

        Dim a, b As Double
        If Line2.Intersect(test, edge, a, b) = LineX.Point Then
          If a >= 0 AndAlso b >= 0 AndAlso b < 1.0 Then
            c += 1
          End If
        End If
      Next
      ' An odd number of crossings means inside.
      Return (c Mod 2) = 1
    End Function

  End Class
End Namespace
