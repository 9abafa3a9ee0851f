' Fits a best-fit plane through a set of points and maps points onto or into a given plane, as
' shared helpers on a class that cannot be instantiated. The fitting routine gathers non-null
' points, lets Rhino fit the plane, then tidies the result by snapping near-axis normals and
' near-integer origin coordinates. Each mapping routine rejects a null plane, walks the input once
' and either drops null entries or keeps them as Nothing, so with include_nulls the output indices
' line up with the input.
Imports RMA.OpenNURBS
Imports RMA.Rhino
Imports Grasshopper.Kernel.Types
Imports System.Runtime.CompilerServices

Namespace Grasshopper.Kernel.Types
    Public NotInheritable Class EH_PointUtil
        Private Sub New()
        End Sub

        Public Shared Function FitPlaneThroughPoints(ByVal pts As IEnumerable(Of EH_Point)) As RMA.OpenNURBS.OnPlane
            Dim p_array As New RMA.OpenNURBS.On3dPointArray
            For Each p In pts
                If p Is Nothing Then Continue For
                p_array.Append(p.Point)
            Next
            ' Null entries were skipped, so an input of only nulls also yields Nothing rather than
            ' a plane.
            If p_array.Count = 0 Then Return Nothing

            Dim plane As New RMA.OpenNURBS.OnPlane
            Dim bbox As New RMA.OpenNURBS.OnBoundingBox
            RMA.Rhino.RhUtil.RhinoFitPlaneToPoints(p_array, plane, bbox)

            '// AUTO CORRECT AXIS-ALIGNED PLANES
            Dim tolerance As Double = 0.0017453292519943296
            ' IsParallelTo reports antiparallel normals as well, so a fitted normal pointing down
            ' is also replaced by +Z. Rebuilding from origin and normal discards the fitted
            ' in-plane axes.
            If plane.zaxis.IsParallelTo(New On3dVector(0, 0, 1), tolerance) Then
                plane = New OnPlane(plane.origin, New On3dVector(0, 0, 1))
            ElseIf plane.zaxis.IsParallelTo(New On3dVector(0, 1, 0), tolerance) Then
                plane = New OnPlane(plane.origin, New On3dVector(0, 1, 0))
            ElseIf plane.zaxis.IsParallelTo(New On3dVector(1, 0, 0), tolerance) Then
                plane = New OnPlane(plane.origin, New On3dVector(1, 0, 0))
            End If

            '// SNAP NEAR-INTEGER ORIGIN COORDINATE
            Dim ox_plane As Integer = Convert.ToInt32(plane.origin.x)
            Dim oy_plane As Integer = Convert.ToInt32(plane.origin.y)
            Dim oz_plane As Integer = Convert.ToInt32(plane.origin.z)
            ' Convert.ToInt32 rounds to the nearest integer, so 2.99999999999 gives 3, the gap of
            ' 1e-11 is under 1e-10, and x becomes exactly 3. Coordinates outside the Int32 range
            ' make the conversion throw.
            If Math.Abs(plane.origin.x - ox_plane) < 0.0000000001 Then
                plane.origin.x = ox_plane
            End If
            If Math.Abs(plane.origin.y - oy_plane) < 0.0000000001 Then
                plane.origin.y = oy_plane
            End If
            If Math.Abs(plane.origin.z - oz_plane) < 0.0000000001 Then
                plane.origin.z = oz_plane
            End If

            ' Origin fields were written directly, so the stored plane equation must be recomputed
            ' to match.
            plane.UpdateEquation()
            Return plane
        End Function

        Public Shared Function PullPointsToPlane(ByVal pts As IEnumerable(Of EH_Point), ByVal plane As RMA.OpenNURBS.IOnPlane, ByVal include_nulls As Boolean) As List(Of EH_Point)
            If plane Is Nothing Then Throw New ArgumentNullException("plane")
            Dim out As New List(Of EH_Point)
            For Each p In pts
                If p Is Nothing Then
                    If include_nulls Then out.Add(Nothing)
                    Continue For
                End If
                out.Add(New EH_Point(plane.ClosestPointTo(p.Point)))
            Next
            Return out
        End Function

        Public Shared Function ProjectPointsToPlane(ByVal pts As IEnumerable(Of EH_Point), ByVal plane As RMA.OpenNURBS.IOnPlane, ByVal include_nulls As Boolean) As List(Of EH_Point)
            If plane Is Nothing Then Throw New ArgumentNullException("plane")
            Dim out As New List(Of EH_Point)
            Dim s As Double, t As Double
            For Each p In pts
                If p Is Nothing Then
                    If include_nulls Then out.Add(Nothing)
                    Continue For
                End If
                ' s and t are the closest point's coordinates along the plane's own axes, so the
                ' result lies in world XY at z = 0 and the distance from the plane is lost.
                plane.ClosestPointTo(p.Point, s, t)
                out.Add(New EH_Point(s, t, 0))
            Next
            Return out
        End Function

        Public Shared Function RemapPointsToPlane(ByVal pts As IEnumerable(Of EH_Point), ByVal plane As RMA.OpenNURBS.IOnPlane, ByVal include_nulls As Boolean) As List(Of EH_Point)
            If plane Is Nothing Then Throw New ArgumentNullException("plane")
            Dim xform As New RMA.OpenNURBS.OnXform
            ' Maps world coordinates into the plane's frame, so unlike the projection the distance
            ' from the plane survives as z.
            xform.ChangeBasis(OnPlane.World_xy, plane)
            Dim out As New List(Of EH_Point)
            For Each p In pts
                If p Is Nothing Then
                    If include_nulls Then out.Add(Nothing)
                    Continue For
                End If
                Dim pt As New EH_Point(p.Point)
                pt.Point.Transform(xform)
                out.Add(pt)
            Next
            Return out
        End Function

    End Class
End Namespace
