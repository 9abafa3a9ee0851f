' Builds two-dimensional Voronoi cells, one per node, by starting each cell from the outline
' polygon and slicing it against other nodes. Solve_BruteForce sorts the nodes by x and scans
' outward from each one, stopping once nodes lie beyond the cell's current radius.
' Solve_Connectivity slices only against the neighbours listed by a Delaunay connectivity diagram.
' Both return one slot per node, indexed by the node's tag after RenumberNodes, and a slot stays
' Nothing where the node is Nothing or no cell was stored.
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Geometry.Voronoi
  Public NotInheritable Class Solver
    Private Sub New()
    End Sub

    Public Shared Function Solve_BruteForce(nodes As Node2List, outline As IEnumerable(Of Node2)) As List(Of Cell2)
      ' Works on a new Node2List, so the sort and renumbering below act on it rather than on the
      ' caller's list object.
      nodes = New Node2List(nodes)
      Dim bndry As List(Of Node2)
      If (TypeOf outline Is List(Of Node2)) Then
        bndry = DirectCast(outline, List(Of Node2))
      Else
        bndry = New List(Of Node2)()
        bndry.AddRange(outline)
      End If
      nodes.RenumberNodes()
      nodes.Sort(Node2List.NodeListSort.X)
      ' Pre-filling with Nothing lets cells be stored by tag in any order, since after the sort
      ' the loop order differs from the tag order.
      Dim output As New List(Of Cell2)(nodes.Count)
      For i As Int32 = 0 To nodes.Count - 1
        Call output.Add(Nothing)
      Next
      For i As Int32 = 0 To nodes.Count - 1
        If (Not nodes(i) Is Nothing) Then
          Dim voro As New Cell2(nodes(i), bndry)
          Dim radius As Double = voro.Radius()
          For j As Int32 = i - 1 To 0 Step -1
            If (Not nodes(j) Is Nothing) Then
              ' Nodes are sorted by x, so once a node lies more than radius to the left of M.x, no
              ' node further left can cut the cell. With M.x = 5 and radius 2, a node at x = 2.9
              ' ends the scan.
              If (nodes(j).x < voro.M.x - radius) Then Exit For
              If (voro.Slice(nodes(j))) Then
                ' An empty C means nothing is left to cut, so scanning stops, and the check below
                ' then leaves this node's slot Nothing.
                If (voro.C.Count = 0) Then Exit For
                ' The radius is refreshed after each successful slice, which tightens the cutoff
                ' for later nodes.
                radius = voro.Radius()
              End If
            End If
          Next
          If (voro.C.Count <> 0) Then
            For j As Int32 = i + 1 To nodes.Count - 1
              If (Not nodes(j) Is Nothing) Then
                If (nodes(j).x > voro.M.x + radius) Then Exit For
                If (voro.Slice(nodes(j))) Then
                  If (voro.C.Count = 0) Then Exit For
                  radius = voro.Radius()
                End If
              End If
            Next
            output(nodes(i).tag) = voro
          End If
        End If
      Next
      Return output
    End Function

    Public Shared Function Solve_Connectivity(nodes As Node2List, diagram As Delaunay.Connectivity, outline As IEnumerable(Of Node2)) As List(Of Cell2)
      If (nodes Is Nothing) Then Throw New ArgumentNullException(NameOf(nodes))
      If (diagram Is Nothing) Then Throw New ArgumentNullException(NameOf(diagram))
      If (outline Is Nothing) Then Throw New ArgumentNullException("boundary")
      Dim bndry As List(Of Node2)
      If (TypeOf outline Is List(Of Node2)) Then
        bndry = DirectCast(outline, List(Of Node2))
      Else
        bndry = New List(Of Node2)()
        bndry.AddRange(outline)
      End If
      nodes = New Node2List(nodes)
      nodes.RenumberNodes()
      Dim output As New List(Of Cell2)(nodes.Count)
      For i As Int32 = 0 To nodes.Count - 1
        Call output.Add(Nothing)
      Next
      For i As Int32 = 0 To nodes.Count - 1
        If (Not nodes(i) Is Nothing) Then
          Dim voro As New Cell2(nodes(i), bndry)
          ' Connections are looked up by list position i, and unlike the brute-force path this
          ' list is not sorted, so positions keep the input order.
          Dim cons As List(Of Int32) = diagram.GetConnections(i)
          ' A node without a connection list gets no cell and keeps a Nothing slot.
          If (cons IsNot Nothing) Then
            For j As Int32 = 0 To cons.Count - 1
              Dim neighbour As Int32 = cons(j)
              ' A node listed as its own neighbour is skipped.
              If (neighbour = i) Then Continue For
              voro.Slice(nodes(neighbour))
            Next
            output(nodes(i).tag) = voro
          End If
        End If
      Next
      Return output
    End Function
  End Class
End Namespace
