Imports Grasshopper.Kernel, Grasshopper.Kernel.Types
Imports Rhino.Geometry, Rhino
Imports GH_IO.Serialization
Imports System.Collections.Concurrent

Namespace VectorComponents.PointComponents
Partial Public Class Component_PullPoint : Inherits GH_TaskCapableComponent(Of Component_PullPoint.SolveResults)

  Public Sub New()
    MyBase.New("Pull Point", "Pull", "Pull a point to a variety of geometry.", "Vector", "Point")
    UpdateMessage()
  End Sub

  Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
    pManager.AddPointParameter("Point", "P", "Point to search from", GH_ParamAccess.item)
    pManager.AddGeometryParameter("Geometry", "G", "Geometry that pulls", GH_ParamAccess.list)
  End Sub

  Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
    pManager.AddPointParameter("Closest Point", "P", "Point on [G] closest to [P]", GH_ParamAccess.item)
    pManager.AddNumberParameter("Distance", "D", "Distance between [P] and its projection onto [G]", GH_ParamAccess.item)
    pManager.AddIntegerParameter("Index", "I", "Index on [G]", GH_ParamAccess.item)
  End Sub

  ''' <summary>
  ''' Reads one iteration's input into an unsolved SolveResults. SolveResults is a Structure, so
  ''' Return Nothing yields a default instance whose Geometry is Nothing. Solve treats that as no
  ''' result, and the outputs come out null.
  ''' </summary>
  Private Function NewUnsolvedResults(DA As IGH_DataAccess) As SolveResults
    ' Declare output holders
    Dim pt As GH_Point = Nothing
    Dim geos As List(Of IGH_GeometricGoo) = New List(Of IGH_GeometricGoo)

    ' Parse input
    If Not DA.GetData(0, pt) OrElse pt Is Nothing Then Return Nothing
    If Not DA.GetDataList(1, geos) OrElse geos Is Nothing Then Return Nothing

    ' Validate inputs
    If pt Is Nothing OrElse Not pt.IsValid Then Return Nothing
    If geos.Count = 0 Then Return Nothing

    ' Create the solve results instance
    Return New SolveResults() With {
      .ClosestOnly = ClosestOnly,
      .Point = pt.Value,
      .Geometry = geos
    }

  End Function

  Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
    If InPreSolve Then
      ' Pre-solve pass. One entry is added per iteration, even for bad input, so
      ' Results(DA.Iteration) lines up in the solve pass.
      Results.Add(NewUnsolvedResults(DA))
      Exit Sub
    End If

    ' Either get the appropriate results instance if it was already run, or solve it here.
    Dim rc As SolveResults = Nothing
    ' No pre-solve pass ran, so this iteration is solved inline.
    If Results.Count = 0 Then
      rc = NewUnsolvedResults(DA)
      rc.Solve()
    Else
      If Not Solved Then
        ' Set before the parallel run so later iterations of the same solution reuse the batch
        ' instead of solving again.
        Solved = True
        ' Partitioner.Create(0, n) hands out ranges with an exclusive upper bound. Each index is
        ' solved by exactly one task.
        Try
        Parallel.ForEach(Partitioner.Create(0, Results.Count),
                         New ParallelOptions() With {.CancellationToken = CancelToken},
                         Sub(range As Tuple(Of Integer, Integer))
                           For idx As Integer = range.Item1 To range.Item2 - 1
                             ' On cancel, the rest of the range stays unsolved and those entries
                             ' give null outputs.
                             If CancelToken.IsCancellationRequested Then Exit For

                             Dim res As SolveResults = Results(idx)
                             res.Solve()
                             ' Results(idx) returns a copy of the structure. The solved copy must
                             ' be written back or the work is lost.
                             Results(idx) = res
                           Next
                         End Sub)
        Catch ex As OperationCanceledException
          ' Entries not reached before the cancel stay unsolved and give null outputs.
        End Try
      End If

      rc = Results(DA.Iteration)
    End If

    ' The output shape follows the current mode, which also set the outputs to item or list
    ' access.
    If ClosestOnly Then
      DA.SetData(0, rc.ClosestPoint)
      DA.SetData(1, rc.Distance)
      DA.SetData(2, rc.Index)
    Else
      DA.SetDataList(0, rc.ClosestPoints)
      DA.SetDataList(1, rc.Distances)
      DA.SetDataList(2, rc.Indexes)
    End If
  End Sub

  Private ReadOnly Results As List(Of SolveResults) = New List(Of SolveResults)
  Private Solved As Boolean

  Protected Overrides Sub AfterSolveInstance()
    MyBase.AfterSolveInstance()

    ' Cleared after each solution so the next one pre-solves from scratch.
    Results.Clear()
    Solved = False
  End Sub

  ''' <summary>
  ''' Computes if a piece of geometry is close enough to a point for this point to be relevant
  ''' </summary>
  ''' <param name="pt">Position to search from</param>
  ''' <param name="geo">Geometry to search</param>
  ''' <param name="radius">Radius to consider</param>
  ''' <returns>True if the geometry may contain a closest point to </returns>
  Private Shared Function IsRelevantGeometry(pt As Point3d, geo As IGH_GeometricGoo, radius As Double) As Boolean
    ' Check for quick exits
    If geo Is Nothing Then Return False
    ' With no radius limit, nothing can be culled.
    If Double.IsPositiveInfinity(radius) Then Return True

    ' We do the following because bbox is a property of IGH_GeometricGoo
    Dim prev As IGH_PreviewData = TryCast(geo, IGH_PreviewData)
    ' A preview ClippingBox is used when available. Otherwise the goo's own bounding box is used.
    Dim bbox As BoundingBox = If(prev?.ClippingBox, geo.Boundingbox)
    Return IsRelevantGeometry(pt, bbox, radius)
  End Function

  ''' <summary>
  ''' Computes if a bounding box is close enough to a point for this point to be relevant
  ''' </summary>
  ''' <param name="pt">Position to search from</param>
  ''' <param name="bbox">Bounding box to search</param>
  ''' <param name="radius">Radius to consider</param>
  ''' <returns>True if the geometry may contain a closest point to </returns>
  Private Shared Function IsRelevantGeometry(pt As Point3d, bbox As BoundingBox, radius As Double) As Boolean
    If Not bbox.IsValid Then Return False

    ' Inflating the box by radius on every side is a conservative test. It never rejects geometry
    ' lying within radius, but near corners it can pass geometry farther away. Example: box 0..1,
    ' radius 2, point (2.5, 0.5, 0.5) lies inside -2..3 and passes.
    bbox.Inflate(radius)
    Return bbox.Contains(pt)
  End Function

  ''' <summary>
  ''' Quick redirection function for Mesh's ClosestPoint function
  ''' </summary>
  ''' <param name="mesh">The mesh to search</param>
  ''' <param name="pt">The point to search for</param>
  ''' <param name="maxDistance">Maximum radius to look from pt</param>
  ''' <returns>A point closest to pt, or Point3d.Unset if there is no point within maxDistance of pt</returns>
  Private Shared Function ClosestPoint(mesh As Rhino.Geometry.Mesh, pt As Point3d, Optional maxDistance As Double = Double.MaxValue) As Point3d
    Dim pp As Point3d
    ' Mesh.ClosestPoint returns a face index, negative when no point lies within maxDistance.
    Return If(mesh.ClosestPoint(pt, pp, maxDistance) >= 0, pp, Point3d.Unset)
  End Function

  ''' <summary>
  ''' Quick redirection function for SubD's ClosestPoint function
  ''' </summary>
  ''' <param name="subd">The subd to search</param>
  ''' <param name="pt">The point to search for</param>
  ''' <param name="maxDistance">Maximum radius to look from pt</param>
  ''' <returns>A point closest to pt, or Point3d.Unset if there is no point within maxDistance of pt</returns>
  Private Shared Function ClosestPoint(subd As Rhino.Geometry.SubD, pt As Point3d, Optional maxDistance As Double = Double.MaxValue) As Point3d
    Dim pp As Point3d
    Dim sc As SubDComponentParameter
    Return If(subd.ClosestPoint(pt, pp, sc, maxDistance), pp, Point3d.Unset)
  End Function

  ''' <summary>
  ''' Quick redirection function for Brep's ClosestPoint function
  ''' </summary>
  ''' <param name="brep">The brep to search</param>
  ''' <param name="pt">The point to search for</param>
  ''' <param name="maxDistance">Maximum radius to look from pt</param>
  ''' <returns>A point closest to pt, or Point3d.Unset if there is no point within maxDistance of pt</returns>
  Private Shared Function ClosestPoint(brep As Rhino.Geometry.Brep, pt As Point3d, Optional maxDistance As Double = Double.MaxValue) As Point3d
    Dim pp As Point3d, closestV As Vector3d, componentIdx As ComponentIndex
    Dim u, v As Double
    ' Only pp is used. The component index, u, v and closestV are discarded.
    Return If(brep.ClosestPoint(pt, pp, componentIdx, u, v, maxDistance, closestV), pp, Point3d.Unset)
  End Function


  Protected Overrides Sub AppendAdditionalComponentMenuItems(menu As System.Windows.Forms.ToolStripDropDown)
    Dim w = GH_DocumentObject.Menu_AppendItem(menu, "Closest Only", AddressOf Menu_ClosestOnlyClicked, True, ClosestOnly)
    w.ToolTipText = "Only pull the point to the closest object"
  End Sub

  Private Sub Menu_ClosestOnlyClicked(sender As Object, e As EventArgs)
    ' The undo is recorded before toggling so that undo restores the previous mode.
    RecordUndoEvent("Closest Only")

    ClosestOnly = Not ClosestOnly
    ExpireSolution(True)
  End Sub

  Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
    Get
      Return GH_Exposure.tertiary
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
    Get
      Return My.Resources.GenericClosestPoint_24x24
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentGuid As System.Guid
    Get
      Return New Guid("{902289DA-28DC-454B-98D4-B8F8AA234516}")
    End Get
  End Property

  ''' <summary>
  ''' Setting the mode also switches every output between item and list access, matching what
  ''' SolveInstance writes. Read goes through this setter, so loaded files get the same access.
  ''' </summary>
  Public Property ClosestOnly As Boolean
    Get
      Return m_closest
    End Get
    Set(value As Boolean)
      m_closest = value
      UpdateMessage()
      If m_closest Then
        For Each param In Params.Output
          param.Access = GH_ParamAccess.item
        Next
      Else
        For Each param In Params.Output
          param.Access = GH_ParamAccess.list
        Next
      End If
    End Set
  End Property
  ''' <summary>
  ''' True matches the item access the outputs are registered with.
  ''' </summary>
  Private m_closest As Boolean = True

  Private Sub UpdateMessage()
    If ClosestOnly Then
      Message = "Closest"
    Else
      Message = "All"
    End If
  End Sub

  Public Overrides Function Write(writer As GH_IWriter) As Boolean
    writer.SetBoolean("ClosestOnly", ClosestOnly)
    Return MyBase.Write(writer)
  End Function

  Public Overrides Function Read(reader As GH_IReader) As Boolean
    ' Files without the key open in Closest mode.
    Dim closest As Boolean = True
    reader.TryGetBoolean("ClosestOnly", closest)
    ClosestOnly = closest
    Return MyBase.Read(reader)
  End Function

#Region "Return Value Class"
  ''' <summary>
  ''' A value type, so every read from a list is a copy.
  ''' </summary>
  Public Structure SolveResults
    ''' <summary>
    ''' Copied from the component when the entry is created. Solve branches on this copy, not on the
    ''' live setting.
    ''' </summary>
    Public ClosestOnly As Boolean

    Public Point As Point3d
    Public Geometry As List(Of IGH_GeometricGoo)

    Public ClosestPoint As GH_Point
    Public Distance As GH_Number
    Public Index As GH_Integer

    Public ClosestPoints As List(Of GH_Point)
    Public Distances As List(Of GH_Number)
    Public Indexes As List(Of GH_Integer)

    Friend Sub Solve()
      ' Null check for input
      If Geometry Is Nothing Then Return

      If ClosestOnly Then
        Dim minDist As Double = Double.PositiveInfinity
        Dim cp As Point3d = Point3d.Unset
        ' Only reported when a hit was found, so MinValue never reaches the output.
        Dim cpIdx As Integer = Integer.MinValue

        For i As Integer = 0 To Geometry.Count - 1
          Dim geo As IGH_GeometricGoo = Geometry(i)

          ' Compute closest point... don't compute if it's farther away than we want
          Dim geoPt As Point3d = Component_PullPoint.ClosestPoint(Point, geo, minDist, True)
          If Not geoPt.IsValid Then Continue For

          ' Don't consider invalid or distant points
          Dim dist As Double = Point.DistanceTo(geoPt)
          ' Only strictly closer points are taken, so on a tie the lower index wins.
          If dist >= minDist Then Continue For

          ' Record minimal distance
          minDist = dist
          cp = geoPt
          cpIdx = i
        Next

        ' With no hit, the single outputs stay Nothing and come out null.
        If minDist < Double.PositiveInfinity Then
          ClosestPoint = New Types.GH_Point(cp)
          Distance = New Types.GH_Number(minDist)
          Index = New Types.GH_Integer(cpIdx)
        End If
      Else
        Dim cPts As List(Of GH_Point) = New List(Of GH_Point)
        Dim dists As List(Of GH_Number) = New List(Of GH_Number)
        Dim idxs As List(Of GH_Integer) = New List(Of GH_Integer)

        For i As Integer = 0 To Geometry.Count - 1
          Dim geo As IGH_GeometricGoo = Geometry(i)

          ' Null geometry gives us null results
          If geo Is Nothing Then
            ' Outputs stay one-to-one with the input list. Null geometry, or geometry with no
            ' closest point, gives null in all three lists.
            cPts.Add(Nothing)
            dists.Add(Nothing)
            idxs.Add(Nothing)
            Continue For
          End If

          ' Closest. Return invalid/null point if there is no closest point.
          Dim cp As Point3d = Component_PullPoint.ClosestPoint(Point, geo, Double.PositiveInfinity, True)
          If Not cp.IsValid Then
            cPts.Add(Nothing)
            dists.Add(Nothing)
            idxs.Add(Nothing)
            Continue For
          End If

          'Distance
          Dim dist As Double = Point.DistanceTo(cp)
          cPts.Add(New Types.GH_Point(cp))
          dists.Add(New Types.GH_Number(dist))
          idxs.Add(New Types.GH_Integer(i))
        Next

        ClosestPoints = cPts
        Distances = dists
        Indexes = idxs
      End If
    End Sub
  End Structure
#End Region
End Class
End Namespace
