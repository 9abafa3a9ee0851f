Imports RMA.Rhino
Imports RMA.OpenNURBS

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace SurfaceComponents.MeshUtil
  ''' <summary>
  ''' Samples the surface on a grid of (U Count + 1) by (V Count + 1) points and joins neighbouring
  ''' samples into quads. The trim flags decide which quads are kept.
  ''' </summary>
  Public Class Component_MeshSurfaceUV
    Inherits EH_Component
    Public Sub New()
      MyBase.New("Mesh Surface", "Mesh UV", "Create a Surface UV mesh", "Mesh", "Triangulation")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As EH_InputParamManager)
      pManager.Register_SurfaceParam("Surface", "S", "Surface geometry", False)
      pManager.Register_IntegerParam("U Count", "U", "Number of quads in U direction", 5, False)
      pManager.Register_IntegerParam("V Count", "V", "Number of quads in V direction", 5, False)
      pManager.Register_BooleanParam("Overhang", "H", "Allow faces to overhang trims", True, False)
      pManager.Register_BooleanParam("Equalize", "Q", "Equalize span length", False, False)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As EH_OutputParamManager)
      pManager.Register_MeshParam("Mesh", "M", "UV Mesh")
    End Sub

    Protected Overrides Sub SolveInstance(ByVal iData As IEH_DataAccess)
      'Get surface
      Dim surfaceIn As EH_Surface = Nothing
      If Not iData.GetData(Of EH_Surface)(0, surfaceIn) Then Return

      'Get grid counts
      Dim countU As Integer
      If Not iData.GetData(Of Integer)(1, countU) Then Return
      Dim countV As Integer
      If Not iData.GetData(Of Integer)(2, countV) Then Return

      Dim allowOverhang As Boolean
      If Not iData.GetData(Of Boolean)(3, allowOverhang) Then Return

      Dim gridEqualized As Boolean
      If Not iData.GetData(Of Boolean)(4, gridEqualized) Then Return

      'Check data
      If Not surfaceIn.IsValid Then Return
      ' Counts below one give no mesh, because both counts are divisors when the grid ratios are
      ' computed.
      If countU < 1 Then Return
      If countV < 1 Then Return

      'Check boundary intersection
      Dim _points As List(Of On3dPoint), _normals As List(Of On3dVector), _incl As List(Of Boolean)
      _points = New List(Of On3dPoint)
      _normals = New List(Of On3dVector)
      _incl = New List(Of Boolean)
      If gridEqualized Then
        UVGridEqualized(surfaceIn, countU, countV, _points, _normals, _incl)
      Else
        UVGrid(surfaceIn, countU, countV, _points, _normals, _incl)
      End If

      'Build grid mesh
      Dim _mesh As New OnMesh(countU * countV, _points.Count, True, False)
      ' Points, normals and inclusion flags share one index. Samples are stored row by row for
      ' each u step, so vertex (u, v) sits at u * (countV + 1) + v.
      For i As Integer = 0 To _points.Count - 1
        _mesh.m_V.Append(New On3fPoint(CSng(_points(i).x), CSng(_points(i).y), CSng(_points(i).z)))
        _mesh.m_N.Append(New On3fVector(CSng(_normals(i).x), CSng(_normals(i).y), CSng(_normals(i).z)))
      Next

      Dim _iFace As Integer = 0
      Dim v0, v1, v2, v3 As Integer

      For u As Integer = 0 To countU - 1
        For v As Integer = 0 To countV - 1

          ' Example with countV = 5: the quad at u = 1, v = 2 uses vertices 8, 14, 15 and 9.
          v0 = u * (countV + 1) + v
          v1 = v0 + (countV + 1)
          v2 = v1 + 1
          v3 = v0 + 1

          'Check uv inclusion
          If allowOverhang Then
            ' With overhang, a quad is kept if any one of its corners lies on the trimmed face.
            ' Without it, all four corners must lie on the face.
            If Not _incl(v0) AndAlso Not _incl(v1) AndAlso Not _incl(v2) AndAlso Not _incl(v3) Then Continue For
            _mesh.SetQuad(_iFace, v0, v1, v2, v3)
            _iFace += 1
          Else 'Check if face is totally included
            If Not _incl(v0) OrElse Not _incl(v1) OrElse Not _incl(v2) OrElse Not _incl(v3) Then Continue For
            _mesh.SetQuad(_iFace, v0, v1, v2, v3)
            _iFace += 1
          End If
        Next
      Next
      ' Vertices used by no quad, such as those outside the trims, are removed only after every
      ' face has been set, since faces refer to the original indices.
      _mesh.CullUnusedVertices()
      iData.SetData(0, _mesh)
    End Sub
    ''' <summary>
    ''' Uses equal parameter steps that include both ends of each domain. On an untrimmed surface
    ''' every sample counts as included.
    ''' </summary>
    Protected Sub UVGrid(ByVal srf As EH_Surface, ByVal Nu As Integer, ByVal Nv As Integer, ByVal pts As List(Of On3dPoint), ByVal nor As List(Of On3dVector), ByVal inc As List(Of Boolean))
      Dim _surf As IOnSurface = srf.Surface
      Dim _trim As Boolean = srf.Trimmed

      'Generate uv points on surface
      Dim u, v As Double
      For U_c As Integer = 0 To Nu
        ' The / operator gives a floating ratio. With Nu = 4 the ratios are 0, 0.25, 0.5, 0.75 and
        ' 1.
        u = _surf.Domain(0).ParameterAt(U_c / Nu)
        For v_c As Integer = 0 To Nv
          v = _surf.Domain(1).ParameterAt(v_c / Nv)
          pts.Add(_surf.PointAt(u, v))
          nor.Add(_surf.NormalAt(u, v))
          If _trim Then
            inc.Add(srf.IsPointOnFace(u, v))
          Else : inc.Add(True)
          End If
        Next
      Next
    End Sub

    ''' <summary>
    ''' Spaces samples by arc length instead of by parameter. Returns False at the first failed
    ''' evaluation, and the lists keep whatever was added before that point.
    ''' </summary>
    Protected Function UVGridEqualized(ByVal srf As EH_Surface, ByVal Nu As Integer, ByVal Nv As Integer, ByVal pts As List(Of On3dPoint), ByVal nor As List(Of On3dVector), ByVal inc As List(Of Boolean)) As Boolean
      Dim _surf As IOnSurface = srf.Surface
      Dim _trim As Boolean = srf.Trimmed

      'Generate uv points on surface
      Dim isoSet As List(Of OnCurve) = GenerateUIsoSeries(_surf, 2)

      Dim _iso As OnCurve
      Dim _pt As On3dPoint
      Dim u, v As Double, t As Double
      For U_c As Integer = 0 To Nu
        ' Each u row is a curve through the points at the same length fraction along every
        ' constant-v curve. The row is then divided by arc length in v.
        _iso = FitEqualizedIsoCurve(_surf, isoSet, U_c / Nu)
        If _iso Is Nothing Then Return False

        For v_c As Integer = 0 To Nv
          If Not _iso.GetNormalizedArcLengthPoint(v_c / Nv, t) Then
            Return False
          End If
          _pt = _iso.PointAt(t)

          ' The point is projected back onto the surface because its u and v are needed for the
          ' surface point, the normal and the trim test.
          If Not _surf.GetClosestPoint(_pt, u, v) Then
            Return False
          End If
          pts.Add(_surf.PointAt(u, v))
          nor.Add(_surf.NormalAt(u, v))
          If _trim Then
            inc.Add(srf.IsPointOnFace(u, v))
          Else : inc.Add(True)
          End If
        Next
      Next

      Return True
    End Function
    ''' <summary>
    ''' Makes Convert.ToInt32(N * span count) intervals across the v domain, which gives one more
    ''' curve than intervals. Example: 3 spans with N = 2 give 6 intervals and 7 curves.
    ''' </summary>
    Protected Function GenerateUIsoSeries(ByVal srf As IOnSurface, ByVal N As Double) As List(Of OnCurve)
      Dim v_0 As Double = srf.Domain(1).Min
      Dim v_1 As Double = srf.Domain(1).Max
      Dim span_count As Integer = Convert.ToInt32(N * srf.SpanCount(1))
      Dim v_i As Double

      Dim rc As New List(Of OnCurve)
      For Nv As Integer = 0 To span_count
        v_i = v_0 + (CDbl(Nv) / CDbl(span_count)) * (v_1 - v_0)
        rc.Add(srf.IsoCurve(0, v_i))
      Next

      Return rc
    End Function
    ''' <summary>
    ''' Returns Nothing if any curve fails to give its ratio point, so no curve is fitted from a
    ''' partial set of points.
    ''' </summary>
    Protected Function FitEqualizedIsoCurve(ByVal srf As IOnSurface, ByVal c_set As List(Of OnCurve), ByVal dydx As Double) As OnCurve
      'Intersect each curve and build a uv point set
      Dim pt2_set As New ArrayOn2dPoint
      Dim c_pt2 As On2dPoint

      For i As Integer = 0 To c_set.Count - 1
        'get ratio point
        c_pt2 = PointAtRatio(srf, c_set(i), dydx)
        If c_pt2 Is Nothing Then Return Nothing

        pt2_set.Append(c_pt2)
      Next

      'Use pt_set to fit a new uv isoCurve
      Return RhUtil.RhinoInterpolatePointsOnSurface(srf, pt2_set, Nothing, 0.01, Nothing)
    End Function
    ''' <summary>
    ''' Converts a fraction of arc length along C into surface u and v. Returns Nothing if either
    ''' step fails.
    ''' </summary>
    Protected Function PointAtRatio(ByVal srf As IOnSurface, ByVal C As IOnCurve, ByVal dydx As Double) As On2dPoint
      'Get point at ratio u percent
      Dim t As Double
      If Not C.GetNormalizedArcLengthPoint(dydx, t) Then
        Return Nothing
      End If

      Dim u, v As Double
      If Not srf.GetClosestPoint(C.PointAt(t), u, v) Then
        Return Nothing
      End If

      Return New On2dPoint(u, v)
    End Function
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        ' Saved documents find this component by its GUID, so the GUID must not change.
        Return New Guid("{58CF422F-19F7-42f7-9619-FC198C51C657}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_24x24() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_MeshSurfaceUV
      End Get
    End Property

  End Class
End Namespace
