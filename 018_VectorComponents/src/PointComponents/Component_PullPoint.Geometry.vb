Imports Grasshopper.Kernel, Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace VectorComponents.PointComponents
Partial Public Class Component_PullPoint

  ''' <summary>
  ''' Finds the point on a piece of geometry closest to pt.
  ''' </summary>
  ''' <param name="pt">The point to search for</param>
  ''' <param name="geo">The geometry to search</param>
  ''' <param name="maxDistance">Maximum radius to look from pt</param>
  ''' <param name="cull">Skip geometry whose box lies beyond maxDistance without computing</param>
  ''' <returns>A point closest to pt, or Point3d.Unset if there is no point within maxDistance of pt</returns>
  Friend Shared Function ClosestPoint(pt As Point3d, geo As IGH_GeometricGoo, maxDistance As Double, cull As Boolean) As Point3d
    If geo Is Nothing OrElse Not geo.IsValid Then Return Point3d.Unset
    If cull AndAlso Not IsRelevantGeometry(pt, geo, maxDistance) Then Return Point3d.Unset

    Dim point As Point3d
    If TypeOf geo Is GH_Point AndAlso GH_Convert.ToPoint3d(geo, point, GH_Conversion.Primary) Then
      Return If(pt.DistanceTo(point) <= maxDistance, point, Point3d.Unset)
    End If

    Dim mesh As Mesh = Nothing
    If TypeOf geo Is GH_Mesh AndAlso GH_Convert.ToMesh(geo, mesh, GH_Conversion.Primary) Then
      Return ClosestPoint(mesh, pt, maxDistance)
    End If

    Dim subd As SubD = Nothing
    If GH_Convert.ToSubD(geo, subd, GH_Conversion.Primary) Then Return ClosestPoint(subd, pt, maxDistance)

    Dim curve As Curve = Nothing
    If GH_Convert.ToCurve(geo, curve, GH_Conversion.Both) Then
      Dim t As Double
      Return If(curve.ClosestPoint(pt, t, maxDistance), curve.PointAt(t), Point3d.Unset)
    End If

    Dim brep As Brep = Nothing
    If GH_Convert.ToBrep(geo, brep, GH_Conversion.Both) Then Return ClosestPoint(brep, pt, maxDistance)

    If GH_Convert.ToMesh(geo, mesh, GH_Conversion.Both) Then Return ClosestPoint(mesh, pt, maxDistance)

    If GH_Convert.ToPoint3d(geo, point, GH_Conversion.Both) Then
      Return If(pt.DistanceTo(point) <= maxDistance, point, Point3d.Unset)
    End If
    Return Point3d.Unset
  End Function

End Class
End Namespace
