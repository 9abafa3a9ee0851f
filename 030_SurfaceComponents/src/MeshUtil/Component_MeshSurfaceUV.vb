' Grasshopper component that turns one surface into a quad mesh on a grid of (U Count + 1) by (V
' Count + 1) samples. SolveInstance checks the inputs, then fills three parallel lists of points,
' normals and trim-inclusion flags. UVGrid spaces the samples evenly in parameter space, while
' UVGridEqualized spaces them by arc length using curves from GenerateUIsoSeries and
' FitEqualizedIsoCurve. Both fill the lists with v varying fastest, so a sample's grid index is
' its mesh vertex index. Faces are kept or dropped according to their corners' flags.
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types

Namespace SurfaceComponents.MeshUtil
  Public Class Component_MeshSurfaceUV
    Inherits GH_Component
    Public Sub New()
      MyBase.New("Mesh Surface", "Mesh UV", "Create a Surface UV mesh", "Mesh", "Triangulation")
    End Sub
    Protected Overrides Sub RegisterInputParams(ByVal pManager As GH_InputParamManager)
      pManager.AddSurfaceParameter("Surface", "S", "Surface geometry", GH_ParamAccess.item)
      pManager.AddIntegerParameter("U Count", "U", "Number of quads in U direction", GH_ParamAccess.item, 5)
      pManager.AddIntegerParameter("V Count", "V", "Number of quads in V direction", GH_ParamAccess.item, 5)
      pManager.AddBooleanParameter("Overhang", "H", "Allow faces to overhang trims", GH_ParamAccess.item, True)
      pManager.AddBooleanParameter("Equalize", "Q", "Equalize span length", GH_ParamAccess.item, False)
    End Sub

    Protected Overrides Sub RegisterOutputParams(ByVal pManager As GH_OutputParamManager)
      pManager.AddMeshParameter("Mesh", "M", "UV Mesh", GH_ParamAccess.item)
    End Sub

    Protected Overrides Sub SolveInstance(ByVal iData As IGH_DataAccess)
      'Get surface
      Dim surfaceIn As GH_Surface = Nothing
      If Not iData.GetData(Of GH_Surface)(0, surfaceIn) Then Return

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
      ' Counts below one end the solve without a message; each count is a number of quads, so each
      ' direction has one more sample than quads.
      If countU < 1 Then Return
      If countV < 1 Then Return

      'Check boundary intersection
      Dim _points As List(Of Point3d), _normals As List(Of Vector3d), _incl As List(Of Boolean)
      _points = New List(Of Point3d)
      _normals = New List(Of Vector3d)
      _incl = New List(Of Boolean)
      ' The equalized path can fail at a fit or projection step, and then no mesh is output; the
      ' plain path always fills the lists.
      If gridEqualized Then
        If Not UVGridEqualized(surfaceIn, countU, countV, _points, _normals, _incl) Then Return
      Else
        UVGrid(surfaceIn, countU, countV, _points, _normals, _incl)
      End If

      'Build grid mesh
      Dim _mesh As New Mesh()
      ' One vertex and one normal per sample, in list order, narrowed to single precision.
      For i As Integer = 0 To _points.Count - 1
        _mesh.Vertices.Add(New Point3f(CSng(_points(i).x), CSng(_points(i).y), CSng(_points(i).z)))
        _mesh.Normals.Add(New Vector3f(CSng(_normals(i).x), CSng(_normals(i).y), CSng(_normals(i).z)))
      Next

      Dim _iFace As Integer = 0
      Dim v0, v1, v2, v3 As Integer

      For u As Integer = 0 To countU - 1
        For v As Integer = 0 To countV - 1

          ' The index is u * (countV + 1) + v because v varies fastest in the lists. Example with
          ' countV = 3: the quad at u = 1, v = 2 uses v0 = 6, v1 = 10, v2 = 11 and v3 = 7.
          v0 = u * (countV + 1) + v
          v1 = v0 + (countV + 1)
          v2 = v1 + 1
          v3 = v0 + 1

          'Check uv inclusion
          If allowOverhang Then
            ' With overhang allowed, a quad is kept if any of its corners lies on the trimmed
            ' face, so faces can reach past trim edges.
            If Not _incl(v0) AndAlso Not _incl(v1) AndAlso Not _incl(v2) AndAlso Not _incl(v3) Then Continue For
            _mesh.Faces.AddFace(v0, v1, v2, v3)
            _iFace += 1
          Else 'Check if face is totally included
            ' Without overhang, all four corners must lie on the face.
            If Not _incl(v0) OrElse Not _incl(v1) OrElse Not _incl(v2) OrElse Not _incl(v3) Then Continue For
            _mesh.Faces.AddFace(v0, v1, v2, v3)
            _iFace += 1
          End If
        Next
      Next
      ' Removes vertices that no kept face uses, such as samples in trimmed-away regions.
      _mesh.Vertices.CullUnused()
      iData.SetData(0, _mesh)
    End Sub
    ''' <summary>
    ''' Samples at evenly spaced normalized parameters. Example: with Nu = 4 and a u domain of 0 to
    ''' 10, U_c = 1 gives ParameterAt(0.25) = 2.5. Untrimmed surfaces flag every sample as included.
    ''' </summary>
    Protected Sub UVGrid(ByVal srf As GH_Surface, ByVal Nu As Integer, ByVal Nv As Integer, ByVal pts As List(Of Point3d), ByVal nor As List(Of Vector3d), ByVal inc As List(Of Boolean))
      Dim _surf As Surface = srf.Face
      Dim _trim As Boolean = Not srf.Value.IsSurface

      'Generate uv points on surface
      Dim u, v As Double
      For U_c As Integer = 0 To Nu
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
    ''' For each u ratio, fits a curve across v through the points at that length fraction of every
    ''' constant-v iso curve. It then divides that curve by length into Nv spans and pulls each
    ''' point back onto the surface by closest point. It returns False on the first failure, leaving
    ''' the lists partly filled.
    ''' </summary>
    Protected Function UVGridEqualized(ByVal srf As GH_Surface, ByVal Nu As Integer, ByVal Nv As Integer, ByVal pts As List(Of Point3d), ByVal nor As List(Of Vector3d), ByVal inc As List(Of Boolean)) As Boolean
      Dim _surf As Surface = srf.Face
      Dim _trim As Boolean = Not srf.Value.IsSurface

      'Generate uv points on surface
      Dim isoSet As List(Of Curve) = GenerateUIsoSeries(_surf, 2)

      Dim _iso As Curve
      Dim _pt As Point3d
      Dim u, v As Double, t As Double
      For U_c As Integer = 0 To Nu
        _iso = FitEqualizedIsoCurve(_surf, isoSet, U_c / Nu)
        If _iso Is Nothing Then Return False

        For v_c As Integer = 0 To Nv
          If Not _iso.NormalizedLengthParameter(v_c / Nv, t) Then
            Return False
          End If
          _pt = _iso.PointAt(t)

          If Not _surf.ClosestPoint(_pt, u, v) Then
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
    ''' Returns constant-v iso curves (direction 0), evenly spaced across the v domain, with N
    ''' curves per v span plus the closing curve.
    ''' </summary>
    Protected Function GenerateUIsoSeries(ByVal srf As Surface, ByVal N As Double) As List(Of Curve)
      Dim v_0 As Double = srf.Domain(1).Min
      Dim v_1 As Double = srf.Domain(1).Max
      ' Example: N = 2 and 3 spans in v give span_count = 6, which yields seven curves at v_0 +
      ' k/6 * (v_1 - v_0).
      Dim span_count As Integer = Convert.ToInt32(N * srf.SpanCount(1))
      Dim v_i As Double

      Dim rc As New List(Of Curve)
      For Nv As Integer = 0 To span_count
        v_i = v_0 + (CDbl(Nv) / CDbl(span_count)) * (v_1 - v_0)
        rc.Add(srf.IsoCurve(0, v_i))
      Next

      Return rc
    End Function
    ''' <summary>
    ''' Interpolates a curve on the surface through the uv points at the given arc-length ratio of
    ''' each curve, in list order. Any invalid point returns Nothing, which UVGridEqualized treats
    ''' as failure.
    ''' </summary>
    Protected Function FitEqualizedIsoCurve(ByVal srf As Surface, ByVal c_set As List(Of Curve), ByVal ratio As Double) As Curve
      'Intersect each curve and build a uv point set
      Dim pt2_set As New List(Of Point2d)
      Dim c_pt2 As Point2d

      For i As Integer = 0 To c_set.Count - 1
        'get ratio point
        c_pt2 = PointAtRatio(srf, c_set(i), ratio)
        If Not c_pt2.IsValid Then Return Nothing

        pt2_set.Add(c_pt2)
      Next

      'Use pt_set to fit a new uv isoCurve
      Return srf.InterpolatedCurveOnSurfaceUV(pt2_set, 0.01)
    End Function
    ''' <summary>
    ''' Converts a fraction of arc length along C into surface u and v. Returns Point2d.Unset if either
    ''' step fails.
    ''' </summary>
    Protected Function PointAtRatio(ByVal srf As Surface, ByVal C As Curve, ByVal ratio As Double) As Point2d
      'Get point at ratio u percent
      Dim t As Double
      If Not C.NormalizedLengthParameter(ratio, t) Then
        Return Point2d.Unset
      End If

      Dim u, v As Double
      If Not srf.ClosestPoint(C.PointAt(t), u, v) Then
        Return Point2d.Unset
      End If

      Return New Point2d(u, v)
    End Function
    Public Overrides ReadOnly Property ComponentGuid() As System.Guid
      Get
        Return New Guid("{58CF422F-19F7-42f7-9619-FC198C51C657}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Default_24x24_MeshSurfaceUV
      End Get
    End Property

  End Class
End Namespace
