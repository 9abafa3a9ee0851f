' Computes the 2D convex hull of a Node2List with a gift-wrapping walk and turns it into a closed
' Rhino polyline. Compute starts at the leftmost node and repeatedly picks the next node so that
' every other node stays on one side, recording indices until the walk returns to the start. The
' ComputeHull overloads collect points into a Node2List, call Compute, and convert the index list
' into a polyline at z = 0.
Namespace Grasshopper.Kernel.Geometry.ConvexHull

  Public Class Solver

#Region "constructors"
    ''' <summary>
    ''' Create a new instance of a convex hull solver.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region

    ''' <summary>
    ''' Compute the convex hull of set of points.
    ''' </summary>
    ''' <param name="nodes">The set of points.</param>
    ''' <param name="hull">This will hold the node indices of the hull afterwards.</param>
    ''' <returns>true or false depending on success.</returns>
    Public Shared Function Compute(ByVal nodes As Node2List, ByVal hull As List(Of Integer)) As Boolean
      If nodes Is Nothing Then Throw New ArgumentNullException("nodes")
      If hull Is Nothing Then Throw New ArgumentNullException("hull")

      ' flags(i) marks nodes already added to the hull so the walk never picks them again. The
      ' start node stays unflagged until it is reached again, which is what ends the loop.
      Dim flags As List(Of Boolean) = New List(Of Boolean)()
      hull.Clear()
      flags.Clear()
      hull.Capacity = nodes.Count
      flags.Capacity = nodes.Count

      ' Fewer than three nodes: zero or one node gives no hull, and two nodes are returned
      ' directly as indices 0 and 1.
      If nodes.Count = 0 Then
        Return False
      ElseIf nodes.Count = 1 Then
        Return False
      ElseIf nodes.Count = 2 Then
        hull.Add(0)
        hull.Add(1)
        Return True
      End If

      For i As Integer = 0 To nodes.Count - 1
        flags.Add(False)
      Next

      Dim p_left As Integer = -1, p_curr As Integer = -1
      For i As Integer = 0 To nodes.Count - 1
        If nodes.Item(i) IsNot Nothing Then
          p_left = i
          p_curr = i
          Exit For
        End If
      Next

      If p_left < 0 Then
        Return False
      End If

      ' Finds the leftmost node, breaking ties on x by the smaller y. Such a node is always on the
      ' hull, so the walk starts there. Null entries are skipped.
      For i As Integer = 1 To nodes.Count - 1
        If nodes.Item(i) IsNot Nothing Then
          If nodes.Item(i).x < nodes.Item(p_left).x Then
            p_left = i
          ElseIf nodes.Item(i).x = nodes.Item(p_left).x Then
            If nodes.Item(i).y < nodes.Item(p_left).y Then
              p_left = i
            End If
          End If
        End If
      Next

      p_curr = p_left

      Do
        Dim p_candid As Integer = -1

        ' When d < 0, node i lies clockwise of the current candidate as seen from p_curr, so it
        ' replaces the candidate. On a collinear tie the farther node wins, because DotProduct of
        ' a vector with itself is the squared length. Example: for (0,0),(2,0),(1,2),(1,1) the
        ' walk starts at index 0 and then picks 1, 2 and finally 0, giving hull {1, 2, 0}:
        ' counterclockwise, with the start node last.
        For i As Integer = 0 To nodes.Count - 1
          If nodes.Item(i) IsNot Nothing AndAlso Not flags(i) AndAlso Not i = p_curr Then
            If p_candid = -1 Then ' First iteration?
              p_candid = i
            Else

              Dim d As Double = CrossProduct(nodes.Item(i), nodes.Item(p_curr), nodes.Item(p_candid))
              If d = 0 Then
                If DotProduct(nodes.Item(p_curr), nodes.Item(i), nodes.Item(i)) > DotProduct(nodes.Item(p_curr), nodes.Item(p_candid), nodes.Item(p_candid)) Then
                  p_candid = i
                End If
              ElseIf d < 0 Then
                p_candid = i
              End If
            End If
          End If
        Next

        ' No unflagged non-null node other than p_curr is left, for example when only one node is
        ' non-null.
        If p_candid < 0 Then Return False
        p_curr = p_candid
        flags(p_curr) = True
        hull.Add(p_curr)
      Loop While p_curr <> p_left

      Return True
    End Function

    ''' <summary>
    ''' z-component of (B-A)×(C-A). Its sign tells on which side of the line A→B the point C lies.
    ''' </summary>
    Private Shared Function CrossProduct(ByVal A As Node2, ByVal B As Node2, ByVal C As Node2) As Double
      Return (B.x - A.x) * (C.y - A.y) - (C.x - A.x) * (B.y - A.y)
    End Function

    ''' <summary>
    ''' Dot product of B-A and C-A. With B = C it is the squared distance from A to B.
    ''' </summary>
    Private Shared Function DotProduct(ByVal A As Node2, ByVal B As Node2, ByVal C As Node2) As Double
      Return (B.x - A.x) * (C.x - A.x) + (B.y - A.y) * (C.y - A.y)
    End Function

    Public Shared Function ComputeHull(ByVal GH_pts As IEnumerable(Of Types.GH_Point)) As Rhino.Geometry.Polyline

      Dim nodes As New Node2List
      ' Null points are skipped and Z is dropped, so the hull is that of the points projected onto
      ' world XY.
      For Each pt In GH_pts
        If pt IsNot Nothing Then nodes.Append(New Node2(pt.Value.X, pt.Value.Y))
      Next

      Return Grasshopper.Kernel.Geometry.ConvexHull.Solver.ComputeHull(nodes)

    End Function

    Public Shared Function ComputeHull(ByVal GH_pts As IEnumerable(Of Types.GH_Point), ByRef plane As Plane) As Rhino.Geometry.Polyline

      Dim nodes As New Node2List
      For Each pt In GH_pts
        If pt IsNot Nothing Then nodes.Append(New Node2(pt.Value.X, pt.Value.Y))
      Next

      Return Grasshopper.Kernel.Geometry.ConvexHull.Solver.ComputeHull(nodes)

    End Function


    Public Shared Function ComputeHull(ByVal pts As Node2List) As Rhino.Geometry.Polyline
      Dim idx As New List(Of Integer)

      ' Returns Nothing when Compute fails. Because the start node is last in the index list, the
      ' polyline begins at the second hull vertex.
      If Not Compute(pts, idx) Then Return Nothing

      Dim poly As New Rhino.Geometry.Polyline(idx.Count)

      For i As Integer = 0 To idx.Count - 1
        poly.Add(pts(idx(i)).x, pts(idx(i)).y, 0.0)
      Next

      ' Repeats the first point so the polyline is closed.
      poly.Add(poly(0))

      Return poly

    End Function
  End Class

End Namespace
