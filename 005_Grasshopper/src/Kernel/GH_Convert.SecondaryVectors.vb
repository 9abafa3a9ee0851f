' Fallback converters for the GH_Convert class that turn an arbitrary object into a UVInterval,
' Matrix, Point3d, Vector3d, Plane or Line, reporting success as a Boolean and the value through
' the ByRef rc argument. Most methods get a type Guid from GetTypeId and test it against
' GH_TypeLib constants in a fixed order, so the first matching branch decides the result. When no
' type branch matches, the methods fall back to broader converters: ToCoordinates for point-like
' data, ToInterval_Secondary, ToCurve and ToSurface, or ToPlane_Secondary, which
' ToVector3d_Secondary calls as its last resort. No state is shared between calls.
Imports System.Linq
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.GUI
Imports System.Windows.Forms
Imports Grasshopper.Utility.Geometry
Imports Rhino.DocObjects
Imports Rhino.DocObjects.Tables
Imports Rhino.Geometry
Imports Rhino.Geometry.Collections
#If RHINO_SDK Then
Imports Rhino
#End If

Namespace Grasshopper.Kernel
  Partial Public NotInheritable Class GH_Convert



    ''' <summary>
    ''' Gives one-dimensional intervals an empty V domain of (0,0) and gives single-surface geometry
    ''' its U and V domains. For example, Interval(2,5) becomes U=(2,5) and V=(0,0). Each branch
    ''' compares Guids for equality, so it applies only to data whose type id matches that exact
    ''' constant.
    ''' </summary>
    Public Shared Function ToUVInterval_Secondary(data As Object, ByRef rc As Types.UVInterval) As Boolean
      If (data Is Nothing) Then Return False
      Dim t As System.Type = data.GetType
      Dim g As Guid = GetTypeId(t)
      Dim itv As Interval = Nothing


      If (g = GH_TypeLib.id_rc_interval) Then
        Dim itv1 As Interval = DirectCast(data, Interval)
        rc = New UVInterval(itv1, New Interval(0, 0))
        Return True
      End If
      If (g = GH_TypeLib.id_gh_interval) Then
        Dim itv1 As GH_Interval = DirectCast(data, GH_Interval)
        rc = New UVInterval(itv1.Value, New Interval(0, 0))
        Return True
      End If
      If (g = GH_TypeLib.id_rc_extrusion) Then
        Dim srf As Rhino.Geometry.Extrusion = DirectCast(data, Rhino.Geometry.Extrusion)
        ' Only an uncapped extrusion with exactly one profile is accepted. Any other extrusion
        ' returns False, so the two domains reported always describe the one surface the object
        ' consists of.
        If (srf.ProfileCount <> 1 OrElse srf.CapCount <> 0) Then Return False
        rc = New UVInterval(srf.Domain(0), srf.Domain(1))
        Return True
      End If
      If (g = GH_TypeLib.id_gh_extrusion) Then
        Dim gh_srf As GH_Extrusion = DirectCast(data, GH_Extrusion)
        Dim srf As Rhino.Geometry.Extrusion = gh_srf.Value
        ' A wrapper with no geometry fails instead of throwing on the Domain call.
        If (srf Is Nothing) Then Return False
        If (srf.ProfileCount <> 1 OrElse srf.CapCount <> 0) Then Return False
        rc = New UVInterval(srf.Domain(0), srf.Domain(1))
        Return True
      End If
      ' These five surface ids all share one cast to the Surface base class, because Domain(0) and
      ' Domain(1) are defined there.
      If (g = GH_TypeLib.id_rc_surface OrElse
        g = GH_TypeLib.id_rc_nurbssurface OrElse
        g = GH_TypeLib.id_rc_sumsurface OrElse
        g = GH_TypeLib.id_rc_revsurface OrElse
        g = GH_TypeLib.id_rc_planesurface) Then

        Dim srf As Rhino.Geometry.Surface = DirectCast(data, Rhino.Geometry.Surface)
        rc = New UVInterval(srf.Domain(0), srf.Domain(1))
        Return True
      End If
      If (g = GH_TypeLib.id_gh_surface) Then
        Dim gh_srf As GH_Surface = DirectCast(data, GH_Surface)
        ' The GH_Surface branch reads its Face rather than its Brep, and a missing face is a
        ' failure.
        Dim srf As Rhino.Geometry.Surface = gh_srf.Face
        If (srf Is Nothing) Then Return False
        rc = New UVInterval(srf.Domain(0), srf.Domain(1))
        Return True
      End If
      If (g = GH_TypeLib.id_rc_brepface) Then
        Dim srf As Rhino.Geometry.BrepFace = DirectCast(data, Rhino.Geometry.BrepFace)
        rc = New UVInterval(srf.Domain(0), srf.Domain(1))
        Return True
      End If
      If (g = GH_TypeLib.id_rc_brep) Then
        Dim brep As Rhino.Geometry.Brep = DirectCast(data, Rhino.Geometry.Brep)
        ' Breps with zero faces or with several faces both fail. A six-faced box brep, for
        ' instance, returns False because it has no single UV domain.
        If (brep.Faces.Count <> 1) Then Return False
        Dim f As BrepFace = brep.Faces(0)
        rc = New UVInterval(f.Domain(0), f.Domain(1))
        Return True
      End If
      If (g = GH_TypeLib.id_gh_brep) Then
        Dim gh_brep As GH_Brep = DirectCast(data, GH_Brep)
        Dim brep As Rhino.Geometry.Brep = gh_brep.Value

        If (brep Is Nothing) Then Return False
        If (brep.Faces.Count <> 1) Then Return False
        Dim f As BrepFace = brep.Faces(0)
        rc = New UVInterval(f.Domain(0), f.Domain(1))
        Return True
      End If


      ' This is the last resort: whatever ToInterval_Secondary accepts becomes the U domain, with
      ' the same (0,0) V domain as the direct interval cases.
      If (ToInterval_Secondary(data, itv) = True) Then
        rc = New UVInterval(itv, New Interval(0, 0))
        Return True
      End If

      Return False
    End Function


    ''' <summary>
    ''' Turns scalars into 1x1 matrices, complex numbers into a 1x2 row [real, imaginary], and
    ''' points and vectors into a 1x3 row [X, Y, Z]. Transforms go through the Matrix constructor.
    ''' For example, True gives [[1.0]] and Point3d(1,2,3) gives [[1,2,3]].
    ''' </summary>
    Public Shared Function ToMatrix_Secondary(data As Object, ByRef rc As Matrix) As Boolean
      If (data Is Nothing) Then Return False
      Dim t As System.Type = data.GetType
      Dim g As Guid = GetTypeId(t)

      If (g = GH_TypeLib.id_bool) Then
        rc = New Matrix(1, 1)
        ' Booleans map to 1.0 or 0.0, so a matrix built from booleans can be used in numeric
        ' arithmetic.
        rc(0, 0) = If(DirectCast(data, Boolean), 1.0, 0.0) : Return True
      End If
      If (g = GH_TypeLib.id_gh_bool) Then
        Dim i As GH_Boolean = DirectCast(data, GH_Boolean)
        rc = New Matrix(1, 1)
        rc(0, 0) = If(i.Value, 1.0, 0.0) : Return True
      End If
      If (g = GH_TypeLib.id_byte) Then
        rc = New Matrix(1, 1)
        ' Byte, Int32 and Single values widen to Double when stored in the cell, so no precision
        ' is lost. For example, Int32 7 stores 7.0.
        rc(0, 0) = DirectCast(data, Byte) : Return True
      End If
      If (g = GH_TypeLib.id_int32) Then
        rc = New Matrix(1, 1)
        rc(0, 0) = DirectCast(data, Int32) : Return True
      End If
      If (g = GH_TypeLib.id_gh_int) Then
        Dim i As GH_Integer = DirectCast(data, GH_Integer)
        rc = New Matrix(1, 1)
        rc(0, 0) = i.Value : Return True
      End If
      If (g = GH_TypeLib.id_double) Then
        rc = New Matrix(1, 1)
        rc(0, 0) = DirectCast(data, Double) : Return True
      End If
      If (g = GH_TypeLib.id_gh_number) Then
        Dim i As GH_Number = DirectCast(data, GH_Number)
        rc = New Matrix(1, 1)
        rc(0, 0) = i.Value : Return True
      End If
      If (g = GH_TypeLib.id_single) Then
        rc = New Matrix(1, 1)
        rc(0, 0) = DirectCast(data, Single) : Return True
      End If
      If (g = GH_TypeLib.id_gh_complexnumber) Then
        Dim c As GH_ComplexNumber = DirectCast(data, GH_ComplexNumber)
        ' The real part goes in column 0 and the imaginary part in column 1. For example, 3+4i
        ' becomes [[3,4]].
        rc = New Matrix(1, 2)
        rc(0, 0) = c.Value.Real
        rc(0, 1) = c.Value.Imaginary
        Return True
      End If
      If (g = GH_TypeLib.id_gh_complex) Then
        Dim c As Types.Complex = DirectCast(data, Types.Complex)
        rc = New Matrix(1, 2)
        rc(0, 0) = c.Real
        rc(0, 1) = c.Imaginary
        Return True
      End If

      If (g = GH_TypeLib.id_rc_transform) Then
        rc = New Matrix(DirectCast(data, Transform))
        Return True
      End If
      If (g = GH_TypeLib.id_gh_transform) Then
        Dim xform As GH_Transform = DirectCast(data, GH_Transform)
        rc = New Matrix(xform.Value)
        Return True
      End If

      If (g = GH_TypeLib.id_string OrElse
        g = GH_TypeLib.id_gh_string) Then

        ' Do NOT convert anything from a string to a matrix.
        ' There are far too many ways in which this conversion does not make sense.
        ' Handle more specific types such as numbers in particular.
        Return False
      End If

      ' Points and vectors, both double and single precision, become a single row rather than a
      ' column. Single-precision components are widened to Double.
      If (g = GH_TypeLib.id_rc_point3d) Then
        Dim p As Point3d = CType(data, Point3d)
        rc = New Matrix(1, 3)
        rc(0, 0) = p.X
        rc(0, 1) = p.Y
        rc(0, 2) = p.Z
        Return True
      End If
      If (g = GH_TypeLib.id_rc_point3f) Then
        Dim p As Point3f = CType(data, Point3f)
        rc = New Matrix(1, 3)
        rc(0, 0) = p.X
        rc(0, 1) = p.Y
        rc(0, 2) = p.Z
        Return True
      End If
      If (g = GH_TypeLib.id_rc_vector3d) Then
        Dim v As Vector3d = CType(data, Vector3d)
        rc = New Matrix(1, 3)
        rc(0, 0) = v.X
        rc(0, 1) = v.Y
        rc(0, 2) = v.Z
        Return True
      End If
      If (g = GH_TypeLib.id_rc_vector3f) Then
        Dim v As Vector3f = CType(data, Vector3f)
        rc = New Matrix(1, 3)
        rc(0, 0) = v.X
        rc(0, 1) = v.Y
        rc(0, 2) = v.Z
        Return True
      End If

      If (g = GH_TypeLib.id_gh_point) Then
        Dim p As GH_Point = DirectCast(data, GH_Point)
        rc = New Matrix(1, 3)
        rc(0, 0) = p.Value.X
        rc(0, 1) = p.Value.Y
        rc(0, 2) = p.Value.Z
        Return True
      End If
      If (g = GH_TypeLib.id_gh_vector) Then
        Dim v As GH_Vector = DirectCast(data, GH_Vector)
        rc = New Matrix(1, 3)
        rc(0, 0) = v.Value.X
        rc(0, 1) = v.Value.Y
        rc(0, 2) = v.Value.Z
        Return True
      End If

      If (g = GH_TypeLib.id_rc_transform) Then
        Dim xform As Transform = DirectCast(data, Transform)
        rc = New Matrix(xform)
        Return True
      End If
      If (g = GH_TypeLib.id_gh_transform) Then
        Dim xform As GH_Transform = DirectCast(data, GH_Transform)
        rc = New Matrix(xform.Value)
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Needs no type dispatch, because every accepted input comes through ToCoordinates. The fourth
    ''' coordinate w starts at 0 and is ignored, so only x, y and z form the point.
    ''' </summary>
    Public Shared Function ToPoint3d_Secondary(data As Object, ByRef rc As Point3d) As Boolean
      If (data Is Nothing) Then Return False

      Dim d As Object = data
      Dim x, y, z As Double
      Dim w As Double = 0
      If (ToCoordinates(d, x, y, z, w) = True) Then
        rc = New Point3d(x, y, z)
        Return True
      End If
      Return False
    End Function

    ''' <summary>
    ''' Points become position vectors. Planes, ellipses, arcs and rectangles yield their plane's Z
    ''' axis, circles their Normal, and lines their Direction. Line directions are not unitized, so
    ''' a line from (0,0,0) to (3,0,0) gives (3,0,0).
    ''' </summary>
    Public Shared Function ToVector3d_Secondary(data As Object, ByRef rc As Vector3d) As Boolean
      If (data Is Nothing) Then Return False
      Dim t As System.Type = data.GetType
      Dim g As Guid = GetTypeId(t)

      If (g = GH_TypeLib.id_rc_point3d) Then
        Dim p As Point3d = CType(data, Point3d)
        rc = New Vector3d(p.X, p.Y, p.Z)
        Return True
      End If
      If (g = GH_TypeLib.id_gh_point) Then
        Dim p As GH_Point = DirectCast(data, GH_Point)
        rc = New Vector3d(p.Value.X, p.Value.Y, p.Value.Z)
        Return True
      End If
      If (g = GH_TypeLib.id_rc_plane) Then
        Dim p As Plane = DirectCast(data, Plane)
        rc = p.ZAxis
        Return True
      End If
      If (g = GH_TypeLib.id_gh_plane) Then
        Dim p As GH_Plane = DirectCast(data, GH_Plane)
        rc = p.Value.ZAxis
        Return True
      End If
      If (g = GH_TypeLib.id_rc_line) Then
        Dim line As Line = DirectCast(data, Line)
        rc = line.Direction
        Return True
      End If
      If (g = GH_TypeLib.id_gh_line) Then
        Dim gh_line As GH_Line = DirectCast(data, GH_Line)
        rc = gh_line.Value.Direction
        Return True
      End If

      If (g = GH_TypeLib.id_rc_ellipse) Then
        Dim e As Ellipse = DirectCast(data, Ellipse)
        rc = e.Plane.ZAxis
        Return True
      End If
      If (g = GH_TypeLib.id_rc_circle) Then
        Dim c As Circle = DirectCast(data, Circle)
        rc = c.Normal
        Return True
      End If
      If (g = GH_TypeLib.id_gh_circle) Then
        Dim c As GH_Circle = DirectCast(data, GH_Circle)
        rc = c.Value.Normal
        Return True
      End If
      If (g = GH_TypeLib.id_rc_arc) Then
        Dim a As Arc = DirectCast(data, Arc)
        rc = a.Plane.ZAxis
        Return True
      End If
      If (g = GH_TypeLib.id_gh_arc) Then
        Dim arc As GH_Arc = DirectCast(data, GH_Arc)
        rc = arc.Value.Plane.ZAxis
        Return True
      End If
      If (g = GH_TypeLib.id_rc_rectangle) Then
        Dim rec As Rectangle3d = DirectCast(data, Rectangle3d)
        rc = rec.Plane.ZAxis
        Return True
      End If
      If (g = GH_TypeLib.id_gh_rectangle) Then
        Dim rec As GH_Rectangle = DirectCast(data, GH_Rectangle)
        rc = rec.Value.Plane.ZAxis
        Return True
      End If
      ' Only directional, spot and rectangular lights carry a direction, and it is unitized.
      ' Because this is an If/ElseIf chain, any other light skips both branches and falls through
      ' to the generic fallbacks below.
      If (g = GH_TypeLib.id_rc_light) Then
        Dim light As Light = DirectCast(data, Light)
        If (light.IsDirectionalLight OrElse light.IsSpotLight OrElse light.IsRectangularLight) Then
          rc = light.Direction
          rc.Unitize()
          Return True
        End If
      ElseIf (g = GH_TypeLib.id_gh_light) Then
        Dim gh_light As GH_Light = DirectCast(data, GH_Light)
        Dim light As Light = gh_light.Value
        If (light.IsDirectionalLight OrElse light.IsSpotLight OrElse light.IsRectangularLight) Then
          rc = light.Direction
          rc.Unitize()
          Return True
        End If
      End If

      ' The generic fallbacks run in order: coordinate-like data first, then the normal of any
      ' plane that can be derived.
      Dim d As Object = data
      Dim x, y, z As Double
      Dim w As Double = 0
      If (ToCoordinates(d, x, y, z, w) = True) Then
        rc = New Vector3d(x, y, z)
        Return True
      End If

      Dim p3 As Plane = Nothing
      ' ToPlane_Secondary can succeed on inputs that ToCoordinates rejects, such as planar curves,
      ' boxes, transforms or annotations. Its Z axis becomes the vector.
      If (ToPlane_Secondary(data, p3) = True) Then
        rc = p3.ZAxis
        Return True
      End If
      Return False
    End Function


    ''' <summary>
    ''' Points and bounding-box centres give world-aligned planes, and geometry that owns a plane
    ''' returns that plane. Transforms and instance references are applied to WorldXY. Planar
    ''' surfaces, breps and extrusions yield their own plane, and annotations their Plane. After
    ''' that come generic curves, then surfaces, then coordinates, and the first success wins.
    ''' </summary>
    Public Shared Function ToPlane_Secondary(data As Object, ByRef rc As Plane) As Boolean
      If (data Is Nothing) Then Return False
      Dim t As System.Type = data.GetType
      Dim g As Guid = GetTypeId(t)

      If (g = GH_TypeLib.id_rc_point3d) Then
        Dim p As Point3d = CType(data, Point3d)
        ' The origin is the point and the axes are world X and Y. For example, point (1,2,3) gives
        ' a plane through (1,2,3) parallel to world XY.
        rc = New Plane(p, Vector3d.XAxis, Vector3d.YAxis)
        Return True
      End If
      If (g = GH_TypeLib.id_gh_point) Then
        Dim p As GH_Point = DirectCast(data, GH_Point)
        rc = New Plane(p.Value, Vector3d.XAxis, Vector3d.YAxis)
        Return True
      End If

      If (g = GH_TypeLib.id_rc_box) Then
        Dim box As Box = DirectCast(data, Box)
        rc = box.Plane : Return True
      End If
      If (g = GH_TypeLib.id_gh_box) Then
        Dim box As GH_Box = DirectCast(data, GH_Box)
        rc = box.Value.Plane : Return True
      End If

      If (g = GH_TypeLib.id_rc_ellipse) Then
        Dim e As Ellipse = DirectCast(data, Ellipse)
        rc = e.Plane
        Return True
      End If
      If (g = GH_TypeLib.id_rc_circle) Then
        Dim c As Circle = DirectCast(data, Circle)
        rc = c.Plane
        Return True
      End If
      If (g = GH_TypeLib.id_gh_circle) Then
        Dim c As GH_Circle = DirectCast(data, GH_Circle)
        rc = c.Value.Plane
        Return True
      End If
      If (g = GH_TypeLib.id_rc_arc) Then
        Dim a As Arc = DirectCast(data, Arc)
        rc = a.Plane
        Return True
      End If
      If (g = GH_TypeLib.id_gh_arc) Then
        Dim arc As GH_Arc = DirectCast(data, GH_Arc)
        rc = arc.Value.Plane
        Return True
      End If
      If (g = GH_TypeLib.id_rc_rectangle) Then
        Dim r As Rectangle3d = DirectCast(data, Rectangle3d)
        rc = r.Plane
        Return True
      End If
      If (g = GH_TypeLib.id_gh_rectangle) Then
        Dim rec As GH_Rectangle = DirectCast(data, GH_Rectangle)
        rc = rec.Value.Plane
        Return True
      End If
      If (g = GH_TypeLib.id_rc_line) Then
        Dim l As Line = DirectCast(data, Line)
        ' The line direction becomes the plane normal through the start point, and the Plane
        ' constructor picks the in-plane X and Y axes.
        rc = New Plane(l.From, l.Direction)
        Return True
      End If
      If (g = GH_TypeLib.id_gh_line) Then
        Dim gh_line As GH_Line = DirectCast(data, GH_Line)
        Dim l As Line = gh_line.Value
        rc = New Plane(l.From, l.Direction)
        Return True
      End If
      If (g = GH_TypeLib.id_rc_transform) Then
        Dim xform As Transform = DirectCast(data, Transform)
        ' The transform moves WorldXY, so the result's origin is the transformed world origin. A
        ' translation by (5,0,0), for instance, gives a plane at (5,0,0) with world axes.
        rc = Plane.WorldXY
        rc.Transform(xform)
        Return True
      End If
      If (g = GH_TypeLib.id_gh_transform) Then
        Dim gh_xform As GH_Transform = DirectCast(data, GH_Transform)
        Dim xform As Transform = gh_xform.Value
        rc = Plane.WorldXY
        rc.Transform(xform)
        Return True
      End If

      If (g = GH_TypeLib.id_rc_surface) Then
        Dim srf As Rhino.Geometry.Surface = DirectCast(data, Rhino.Geometry.Surface)
        ' TryGetPlane fails for non-planar surfaces, and the method then returns False without
        ' trying the later curve or surface fallbacks.
        If (srf.TryGetPlane(rc) = True) Then
          Return True
        End If
        Return False
      End If
      If (g = GH_TypeLib.id_gh_surface) Then
        Dim gh_srf As GH_Surface = DirectCast(data, GH_Surface)
        Dim srf As Rhino.Geometry.Brep = gh_srf.Value
        ' The GH_Surface branch uses the wrapped Brep and requires exactly one face, unlike the
        ' UVInterval converter, which reads Face.
        If (srf.Faces.Count <> 1) Then Return False
        If (srf.Faces(0).TryGetPlane(rc) = True) Then
          Return True
        End If
        Return False
      End If
      If (g = GH_TypeLib.id_rc_extrusion) Then
        Dim ext As Rhino.Geometry.Extrusion = DirectCast(data, Rhino.Geometry.Extrusion)
        ' The extrusion must have one profile, no caps and be planar. The frame is then evaluated
        ' at the midpoint of both domains, and FrameAt's own success flag becomes the result.
        If (ext.ProfileCount <> 1) Then Return False
        If (ext.CapCount <> 0) Then Return False
        If (ext.IsPlanar = False) Then Return False
        Return ext.FrameAt(ext.Domain(0).Mid, ext.Domain(1).Mid, rc)
      End If
      If (g = GH_TypeLib.id_gh_extrusion) Then
        Dim gh_ext As GH_Extrusion = DirectCast(data, GH_Extrusion)
        Dim ext As Rhino.Geometry.Extrusion = gh_ext.Value
        If (ext.ProfileCount <> 1) Then Return False
        If (ext.CapCount <> 0) Then Return False
        If (ext.IsPlanar = False) Then Return False
        Return ext.FrameAt(ext.Domain(0).Mid, ext.Domain(1).Mid, rc)
      End If
      If (g = GH_TypeLib.id_rc_brep) Then
        Dim brep As Rhino.Geometry.Brep = DirectCast(data, Rhino.Geometry.Brep)
        If (brep.Faces.Count <> 1) Then Return False
        If (brep.Faces(0).TryGetPlane(rc) = True) Then
          Return True
        End If
        Return False
      End If
      If (g = GH_TypeLib.id_gh_brep) Then
        Dim gh_brep As GH_Brep = CType(data, GH_Brep)
        Dim brep As Rhino.Geometry.Brep = gh_brep.Value
        If (brep.Faces.Count <> 1) Then Return False
        If (brep.Faces(0).TryGetPlane(rc) = True) Then
          Return True
        End If
        Return False
      End If

      If (g = GH_TypeLib.id_rc_instancereference) Then
        Dim ir As Rhino.Geometry.InstanceReferenceGeometry = DirectCast(data, Rhino.Geometry.InstanceReferenceGeometry)
        ' The instance's placement transform is applied to WorldXY, so the plane shows where and
        ' how the instance's world axes were placed.
        Dim xform As Transform = ir.Xform
        rc = Plane.WorldXY
        rc.Transform(xform)
        Return True
      End If
#If MODEL_CONTENT Then
      If (g = GH_TypeLib.id_gh_instancereference) Then
        Dim gh_ir As GH_InstanceReference = DirectCast(data, GH_InstanceReference)
        Dim ir As Rhino.Geometry.InstanceReferenceGeometry = gh_ir.Value
        ' A missing instance geometry has no transformation to give a plane.
        If ir Is Nothing Then Return False
        Dim xform As Transform = ir.Xform
        rc = Plane.WorldXY
        rc.Transform(xform)
        Return True
      End If
#End If

      If (g = GH_TypeLib.id_rc_hatch) Then
        Dim hatch As Hatch = DirectCast(data, Hatch)
        rc = hatch.Plane
        Return True
      End If
#If MODEL_CONTENT Then
      If (g = GH_TypeLib.id_gh_hatch) Then
        Dim gh_hatch As GH_Hatch = DirectCast(data, GH_Hatch)
        Dim hatch As Hatch = gh_hatch.Value
        rc = hatch.Plane
        Return True
      End If
#End If

      If (g = GH_TypeLib.id_rc_detailview) Then
        Dim view As DetailView = DirectCast(data, DetailView)
        ' A detail view yields a world-aligned plane at the centre of its bounding box. True asks
        ' GetBoundingBox for an accurate box.
        Dim bbox As BoundingBox = view.GetBoundingBox(True)
        rc = New Plane(bbox.Center, Vector3d.XAxis, Vector3d.YAxis)
        Return True
      End If
#If MODEL_CONTENT Then
      If (g = GH_TypeLib.id_gh_detailview) Then
        Dim gh_view As GH_DetailView = DirectCast(data, GH_DetailView)
        Dim view As DetailView = gh_view.Value
        Dim bbox As BoundingBox = view.GetBoundingBox(True)
        rc = New Plane(bbox.Center, Vector3d.XAxis, Vector3d.YAxis)
        Return True
      End If
#End If

      ' Annotation special case
#If MODEL_CONTENT Then
      ' The wrapped annotation is replaced by its inner value so that one TypeOf test handles both
      ' wrapped and plain annotations. Unlike the Guid checks above, TypeOf also matches every
      ' subclass of AnnotationBase.
      If (TypeOf data Is GH_AnnotationBase) Then data = DirectCast(data, GH_AnnotationBase).Value
#End If
      If (TypeOf data Is AnnotationBase) Then
        Dim annotation As AnnotationBase = DirectCast(data, AnnotationBase)
        rc = annotation.Plane
        Return True
      End If

      Dim crv As Curve = Nothing
      ' A straight curve gets a plane at its start point with its normal along the sum of the
      ' start and end tangents, which both point along the line. A non-straight curve succeeds
      ' only if it is planar. If it is not, the surface and coordinate fallbacks still run.
      If (ToCurve(data, crv, GH_Conversion.Both)) Then
        If (crv.IsLinear) Then
          rc = New Plane(crv.PointAtStart, crv.TangentAtStart + crv.TangentAtEnd)
          Return True
        End If
        If (crv.TryGetPlane(rc)) Then Return True
      End If

      Dim s As Rhino.Geometry.Surface = Nothing
      If (ToSurface(data, s, GH_Conversion.Both)) Then
        ' This stage is reached only when no earlier branch returned. Any surface conversion that
        ' ToSurface allows is accepted if the surface is planar.
        If (s.TryGetPlane(rc)) Then Return True
      End If

      'Points.
      Dim d As Object = data
      Dim x, y, z As Double
      Dim w As Double = 0
      ' Anything that reduces to coordinates becomes a world-aligned plane at that point, matching
      ' the explicit point branches at the top.
      If (ToCoordinates(d, x, y, z, w) = True) Then
        Dim po As Point3d = New Point3d(x, y, z)
        rc = New Plane(po, Vector3d.XAxis, Vector3d.YAxis)
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Accepts anything ToCurve can convert whose result is straight, and joins its two endpoints.
    ''' For example, a straight polyline from (0,0,0) through (2,0,0) to (4,0,0) gives the line
    ''' (0,0,0)-(4,0,0), dropping the interior vertex. Data that is not a curve, or is a curved
    ''' curve, returns False with rc untouched.
    ''' </summary>
    Public Shared Function ToLine_Secondary(data As Object, ByRef rc As Line) As Boolean
      If (data Is Nothing) Then Return False

      Dim crv As Curve = Nothing
      If (ToCurve(data, crv, GH_Conversion.Both) = False) Then Return False
      If (crv.IsLinear = False) Then Return False

      rc = New Line(crv.PointAtStart, crv.PointAtEnd)
      Return True
    End Function

  End Class
End Namespace
