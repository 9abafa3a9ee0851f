' Pulls a point onto a list of geometry and reports either the single nearest result or one result
' for every geometry item. SolveInstance reads the point, the Closest flag and the geometry list,
' then hands each projection to Component_PullPoint.ClosestPoint. In closest mode the running
' minimum distance is passed into that call as its distance argument. In list mode, null or failed
' items produce null entries so the outputs line up with the input list.
Imports Grasshopper.Kernel, Grasshopper.Kernel.Types
Imports Rhino.Geometry, Rhino

Namespace VectorComponents.PointComponents
Public Class Component_PullPoint_OBSOLETE : Inherits GH_Component
  Public Sub New()
    MyBase.new("Pull Point", "Pull", "Pull a point to a variety of geometry.", "Vector", "Point")
  End Sub

  Protected Overrides Sub RegisterInputParams(pManager As GH_Component.GH_InputParamManager)
    pManager.AddPointParameter("Point", "P", "Point to search from", GH_ParamAccess.item)
    pManager.AddGeometryParameter("Geometry", "G", "Geometry that pulls", GH_ParamAccess.list)
    pManager.AddBooleanParameter("Closest", "C", "Only return the closest pull", GH_ParamAccess.item, True)
  End Sub

  Protected Overrides Sub RegisterOutputParams(pManager As GH_Component.GH_OutputParamManager)
    pManager.AddPointParameter("Closest Point", "P", "Point on [G] closest to [P]", GH_ParamAccess.item)
    pManager.AddNumberParameter("Distance", "D", "Distance between [P] and its projection onto [G]", GH_ParamAccess.item)
  End Sub

  Protected Overrides Sub SolveInstance(DA As IGH_DataAccess)
    ' Parse input
    Dim pt As Point3d = Point3d.Unset
    Dim bClosest As Boolean
    Dim geos As List(Of IGH_GeometricGoo) = New List(Of IGH_GeometricGoo)

    If Not DA.GetData(0, pt) Then Return
    ' The Closest flag has a default of True, so this read still succeeds when nothing is wired
    ' into that input.
    If Not DA.GetData(2, bClosest) Then Return
    If Not DA.GetDataList(1, geos) Then Return

    ' Validate input
    If Not pt.IsValid Then Return
    If geos.Count = 0 Then Return

    ' Compare to all geometry and find the closest one
    If bClosest Then
      ' Positive infinity means no candidate has been found yet. The output step checks for it to
      ' decide whether to emit nulls.
      Dim minDist As Double = Double.PositiveInfinity
      Dim cp As Point3d = Point3d.Unset

      For Each geo In geos
        ' We don't consider null geometry
        If geo Is Nothing Then Continue For

        ' Compute the closest point... don't compute if it's farther away than we want
        Dim geoPt As Point3d = Component_PullPoint.ClosestPoint(pt, geo, minDist, True)

        ' Don't consider invalid or distant points
        If Not geoPt.IsValid Then Continue For
        Dim dist As Double = pt.DistanceTo(geoPt)
        ' Because the test is >=, a tie keeps the earlier item. With distances 2, 2, 1 the minimum
        ' goes 2 (first item), stays, then becomes 1.
        If dist >= minDist Then Continue For

        ' Save valid geometry
        If geo.IsValid Then
          ' Invalid geometry is still measured, but it can never become the minimum.
          minDist = dist
          cp = geoPt
        End If
      Next

      ' Set output data and finish
      If minDist = Double.PositiveInfinity Then
        ' Reached when every item was null, invalid or gave no valid point.
        DA.SetData(0, Nothing)
        DA.SetData(1, Nothing)
      Else
        DA.SetData(0, cp)
        DA.SetData(1, minDist)
      End If

      ' Ends the solve here so the list-mode code below never runs.
      Return
    End If

    ' Compare to all geometry
    Dim cPts As List(Of GH_Point) = New List(Of GH_Point)
    Dim dists As List(Of GH_Number) = New List(Of GH_Number)

    For Each geo In geos
      ' Null geometry gives us null results
      If geo Is Nothing Then
        cPts.Add(Nothing)
        dists.Add(Nothing)
        Continue For
      End If

      ' Closest. Return invalid/null point if there is no closest point.
      Dim cp As Point3d = Component_PullPoint.ClosestPoint(pt, geo, Double.PositiveInfinity, True)
      ' A failed item adds a null pair instead of being dropped. For inputs [a, bad, c] the
      ' outputs become [pa, null, pc].
      If Not cp.IsValid OrElse Not geo.IsValid Then
        cPts.Add(Nothing)
        dists.Add(Nothing)
        Continue For
      End If

      'Distance
      Dim dist As Double = pt.DistanceTo(cp)
      cPts.Add(New Types.GH_Point(cp))
      dists.Add(New Types.GH_Number(dist))
    Next

    ' Output
    DA.SetDataList(0, cPts)
    DA.SetDataList(1, dists)
  End Sub

  Public Overrides ReadOnly Property Exposure As Grasshopper.Kernel.GH_Exposure
    Get
      ' Hidden keeps this component off the toolbar.
      Return GH_Exposure.hidden
    End Get
  End Property

  Protected Overrides ReadOnly Property Icon As System.Drawing.Bitmap
    Get
      Return My.Resources.GenericClosestPoint_24x24
    End Get
  End Property

  Public Overrides ReadOnly Property ComponentGuid As System.Guid
    Get
      Return New Guid("{CF3A0865-4882-46bd-91A1-D512ACF95BE4}")
    End Get
  End Property
End Class
End Namespace
