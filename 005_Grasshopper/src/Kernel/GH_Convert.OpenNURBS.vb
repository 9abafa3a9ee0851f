Imports Rhino.Geometry
Imports RMA.OpenNURBS

Namespace Grasshopper.Kernel

  ''' <summary>
  ''' Conversions to the older host geometry (RMA.OpenNURBS) that the script type hints hand to
  ''' scripts. Data already of the older kind passes as it is; anything else goes through the
  ''' current conversion of the same name and is wrapped.
  ''' </summary>
  Partial Public NotInheritable Class GH_Convert

    ''' <summary>
    ''' A script's older point is passed back as the same instance. Other data goes through
    ''' ToPoint3d at the given level, and the resulting struct is wrapped in a new On3dPoint.
    ''' </summary>
    Public Shared Function ToOn3dPoint(ByVal data As Object, ByVal conversion_level As GH_Conversion) As IOn3dPoint
      If TypeOf data Is IOn3dPoint Then Return DirectCast(data, IOn3dPoint)
      Dim pt As Point3d
      ' A failed conversion gives Nothing rather than an exception, so callers must test the
      ' result before using it.
      If Not ToPoint3d(data, pt, conversion_level) Then Return Nothing
      Return New On3dPoint(pt)
    End Function

    Public Shared Function ToOn3dVector(ByVal data As Object, ByVal conversion_level As GH_Conversion) As IOn3dVector
      If TypeOf data Is IOn3dVector Then Return DirectCast(data, IOn3dVector)
      Dim vec As Vector3d
      ' Wrapping happens only after a successful conversion, so a failure never produces a
      ' zero-length vector.
      If Not ToVector3d(data, vec, conversion_level) Then Return Nothing
      Return New On3dVector(vec)
    End Function

    Public Shared Function ToOnPlane(ByVal data As Object, ByVal conversion_level As GH_Conversion) As IOnPlane
      If TypeOf data Is IOnPlane Then Return DirectCast(data, IOnPlane)
      Dim pln As Rhino.Geometry.Plane
      If Not ToPlane(data, pln, conversion_level) Then Return Nothing
      ' The whole plane, including origin and axes, is handed to the older plane type in one call.
      Return New OnPlane(pln)
    End Function

    Public Shared Function ToOnInterval(ByVal data As Object, ByVal conversion_level As GH_Conversion) As IOnInterval
      If TypeOf data Is IOnInterval Then Return DirectCast(data, IOnInterval)
      Dim dom As Interval
      If Not ToInterval(data, dom, conversion_level) Then Return Nothing
      ' The bounds are passed in their own order, so a decreasing interval stays decreasing. For
      ' example, 5 to 0 becomes OnInterval(5, 0).
      Return New OnInterval(dom.T0, dom.T1)
    End Function

    Public Shared Function ToOnLine(ByVal data As Object, ByVal conversion_level As GH_Conversion) As IOnLine
      If TypeOf data Is IOnLine Then Return DirectCast(data, IOnLine)
      Dim ln As Rhino.Geometry.Line
      If Not ToLine(data, ln, conversion_level) Then Return Nothing
      ' Each endpoint is wrapped as its own On3dPoint before the older line is built.
      Return New OnLine(New On3dPoint(ln.From), New On3dPoint(ln.To))
    End Function

    Public Shared Function ToOnCircle(ByVal data As Object, ByVal conversion_level As GH_Conversion) As IOnCircle
      If TypeOf data Is IOnCircle Then Return DirectCast(data, IOnCircle)
      Dim c As Rhino.Geometry.Circle
      If Not ToCircle(data, c, conversion_level) Then Return Nothing
      ' Only the circle's plane and radius carry over, since these fully define the circle.
      Return New OnCircle(New OnPlane(c.Plane), c.Radius)
    End Function

    ''' <summary>
    ''' The older arc starts at angle zero, so the plane is turned to the arc's start angle.
    ''' </summary>
    Public Shared Function ToOnArc(ByVal data As Object, ByVal conversion_level As GH_Conversion) As IOnArc
      If TypeOf data Is IOnArc Then Return DirectCast(data, IOnArc)
      Dim a As Arc
      If Not ToArc(data, a, conversion_level) Then Return Nothing
      Dim pln As Rhino.Geometry.Plane = a.Plane
      ' The arc's plane is a separate value, so rotating it leaves a unchanged. For example, an
      ' arc from π/2 to π gets its plane turned by π/2 about its own Z axis, and OnArc receives
      ' that sweep of π/2.
      pln.Rotate(a.StartAngle, pln.ZAxis)
      Return New OnArc(New OnPlane(pln), a.Radius, a.Angle)
    End Function

    Public Shared Function ToOnCurve(ByVal data As Object, ByVal conversion_level As GH_Conversion) As IOnCurve
      If TypeOf data Is IOnCurve Then Return DirectCast(data, IOnCurve)
      Dim crv As Curve = Nothing
      ' ToCurve_Primary returns True yet sets Nothing for an empty GH_Curve, so the result is also
      ' checked for Nothing before it is wrapped.
      If Not ToCurve(data, crv, conversion_level) OrElse crv Is Nothing Then Return Nothing
      Return New OnCurve(crv)
    End Function

    Public Shared Function ToOnSurface(ByVal data As Object, ByVal conversion_level As GH_Conversion) As IOnSurface
      If TypeOf data Is IOnSurface Then Return DirectCast(data, IOnSurface)
      Dim srf As Surface = Nothing
      If Not ToSurface(data, srf, conversion_level) OrElse srf Is Nothing Then Return Nothing
      Return New OnSurface(srf)
    End Function

    Public Shared Function ToOnBrep(ByVal data As Object, ByVal conversion_level As GH_Conversion) As IOnBrep
      If TypeOf data Is IOnBrep Then Return DirectCast(data, IOnBrep)
      Dim brp As Brep = Nothing
      ' An empty GH_Brep likewise converts with True and Nothing, which is caught here.
      If Not ToBrep(data, brp, conversion_level) OrElse brp Is Nothing Then Return Nothing
      Return New OnBrep(brp)
    End Function

    ''' <summary>
    ''' This path has no conversion level and relies only on the exact-type checks in
    ''' ToMesh_Primary.
    ''' </summary>
    Public Shared Function ToOnMesh_Primary(ByVal data As Object) As IOnMesh
      If TypeOf data Is IOnMesh Then Return DirectCast(data, IOnMesh)
      Dim msh As Mesh = Nothing
      If Not ToMesh_Primary(data, msh) OrElse msh Is Nothing Then Return Nothing
      Return New OnMesh(msh)
    End Function

    ''' <summary>
    ''' Unlike the primary version, data that is already an IOnMesh is not passed through here.
    ''' Every input goes to ToMesh_Secondary.
    ''' </summary>
    Public Shared Function ToOnMesh_Secondary(ByVal data As Object) As IOnMesh
      Dim msh As Mesh = Nothing
      If Not ToMesh_Secondary(data, msh) OrElse msh Is Nothing Then Return Nothing
      Return New OnMesh(msh)
    End Function

    ''' <summary>
    ''' Curves, surfaces, breps and meshes as older geometry; Nothing for any other data.
    ''' </summary>
    Public Shared Function ToOnGeometry(ByVal data As Object) As IOnGeometry
      If TypeOf data Is IOnGeometry Then Return DirectCast(data, IOnGeometry)
      Dim geom As GeometryBase = ToGeometryBase(data)
      ' Each check uses TypeOf, so subclasses such as NurbsCurve or NurbsSurface match too. Curve
      ' is tested first.
      If TypeOf geom Is Curve Then Return New OnCurve(DirectCast(geom, Curve))
      If TypeOf geom Is Brep Then Return New OnBrep(DirectCast(geom, Brep))
      If TypeOf geom Is Surface Then Return New OnSurface(DirectCast(geom, Surface))
      If TypeOf geom Is Mesh Then Return New OnMesh(DirectCast(geom, Mesh))
      ' A geom of Nothing, or any geometry that is not one of these four kinds, ends here.
      Return Nothing
    End Function

  End Class
End Namespace
