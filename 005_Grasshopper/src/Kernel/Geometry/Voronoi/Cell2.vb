Namespace Grasshopper.Kernel.Geometry.Voronoi
  ''' <summary>
  ''' A planar Voronoi cell: the outline polygon C around the node M. It starts as the boundary
  ''' and every slice keeps the half on M's side of the line halfway between M and another node.
  ''' </summary>
  Public Class Cell2
    ''' <summary>The node the cell belongs to.</summary>
    Public M As Node2
    ''' <summary>The corners of the cell, open (the first corner is not repeated).</summary>
    Public C As List(Of Node2)

    Public Sub New(ByVal node As Node2, ByVal boundary As List(Of Node2))
      M = node
      C = New List(Of Node2)(boundary.Count)
      For Each corner As Node2 In boundary
        C.Add(New Node2(corner))
      Next
      ' A closed outline repeats its first corner at the end; the cell keeps it once.
      If (C.Count > 1 AndAlso C(0).DistanceSquared(C(C.Count - 1)) = 0.0) Then C.RemoveAt(C.Count - 1)
    End Sub

    ''' <summary>
    ''' The reach of the cell: twice the largest distance from M to a corner. A node farther from
    ''' M than this cannot cut the cell.
    ''' </summary>
    Public Function Radius() As Double
      Dim max As Double = 0.0
      For Each corner As Node2 In C
        max = Math.Max(max, M.DistanceSquared(corner))
      Next
      Return 2.0 * Math.Sqrt(max)
    End Function

    ''' <summary>
    ''' Cuts the cell with the line halfway between M and the node, keeping M's side.
    ''' Returns True when the cell changed.
    ''' </summary>
    Public Function Slice(ByVal node As Node2) As Boolean
      If (node Is Nothing) Then Return False
      Dim dx As Double = M.x - node.x
      Dim dy As Double = M.y - node.y
      If (dx = 0.0 AndAlso dy = 0.0) Then Return False
      Dim mx As Double = 0.5 * (M.x + node.x)
      Dim my As Double = 0.5 * (M.y + node.y)

      ' Signed distance (times the node distance) of each corner: positive on M's side.
      Dim side As New List(Of Double)(C.Count)
      Dim cut As Boolean = False
      For Each corner As Node2 In C
        Dim d As Double = (corner.x - mx) * dx + (corner.y - my) * dy
        side.Add(d)
        If (d < 0.0) Then cut = True
      Next
      If (Not cut) Then Return False

      Dim result As New List(Of Node2)(C.Count + 1)
      For i As Integer = 0 To C.Count - 1
        Dim j As Integer = (i + 1) Mod C.Count
        If (side(i) >= 0.0) Then result.Add(C(i))
        If ((side(i) > 0.0 AndAlso side(j) < 0.0) OrElse (side(i) < 0.0 AndAlso side(j) > 0.0)) Then
          Dim t As Double = side(i) / (side(i) - side(j))
          result.Add(New Node2(C(i).x + t * (C(j).x - C(i).x), C(i).y + t * (C(j).y - C(i).y)))
        End If
      Next
      ' Fewer than three corners enclose nothing: the cell is cut away.
      If (result.Count < 3) Then result.Clear()
      C = result
      Return True
    End Function
  End Class
End Namespace
