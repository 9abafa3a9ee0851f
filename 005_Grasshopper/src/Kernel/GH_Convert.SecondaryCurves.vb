' Converts loosely typed values into Rectangle3d, Circle, Arc, Curve, Surface and Brep geometry as
' a secondary route of GH_Convert. Each function reads a type id from GetTypeId and builds the
' result directly for the types it knows. Several then fall back to ToCurve with
' GH_Conversion.Both and test whether that curve is an exact polyline, an arc or a closed planar
' outline. Circle conversion runs entirely through ToArc. Breps, extrusions and surfaces become
' curves through two private helpers that join boundary pieces and accept exactly one joined
' result.
Imports Grasshopper.Kernel.Types
Imports Rhino
Imports Rhino.Geometry
Imports System.Drawing

Namespace Grasshopper.Kernel
  Partial Public NotInheritable Class GH_Convert
    ''' <summary>
    ''' Tolerance that ToArc_Secondary passes to TryGetArc when it fits an arc to an arbitrary
    ''' curve.
    ''' </summary>
    Friend Shared comp_tolerance As Double

#Region "Geometry"

    ''' <summary>
    ''' Types with a known rectangular shape are handled in the Select. Other curve types are read
    ''' through their control polygon, so an exact result needs degree-1 geometry. Anything else
    ''' must convert through ToCurve into a polyline that CreateFromPolyline accepts as a valid
    ''' rectangle.
    ''' </summary>
    Public Shared Function ToRectangle3d_Secondary(data As Object, ByRef rc As Rectangle3d) As Boolean
      If data Is Nothing Then Return False
      Select Case GetTypeId(data.GetType())

#Region "Default Types"
        Case GH_TypeLib.id_rectangle
          Dim rect = CType(data, Rectangle)
          ' Top and Bottom supply the Y interval on WorldXY. For example, Rectangle(10, 20, 30,
          ' 40) gives X from 10 to 40 and Y from 20 to 60.
          rc = New Rectangle3d(Plane.WorldXY, New Interval(rect.Left, rect.Right), New Interval(rect.Top, rect.Bottom))
          Return True

        Case GH_TypeLib.id_rectanglef
          Dim rect = CType(data, RectangleF)
          rc = New Rectangle3d(Plane.WorldXY, New Interval(rect.Left, rect.Right), New Interval(rect.Top, rect.Bottom))
          Return True
#End Region

#Region "Rhino Common"

        Case GH_TypeLib.id_rc_polyline
          ' CreateFromPolyline returns an invalid rectangle when the points do not form one, so
          ' the output is assigned only after the IsValid check.
          Dim rec = Rectangle3d.CreateFromPolyline(CType(data, Polyline))
          If Not rec.IsValid Then Return False
          rc = rec
          Return True

        Case GH_TypeLib.id_rc_polylinecurve
          Return ToRectangle3d_Secondary(CType(data, PolylineCurve).ToPolyline(), rc)

        Case GH_TypeLib.id_rc_nurbscurve
          ' The control polygon stands in for the curve itself. For a degree-1 curve the two
          ' coincide; for higher degrees the rectangle comes from the control points.
          Return ToRectangle3d_Secondary(CType(data, NurbsCurve).Points.ControlPolygon(), rc)

        Case GH_TypeLib.id_rc_polycurve
          ' The polycurve is converted to a single NURBS curve first, so that all its segments
          ' share one control polygon.
          Return ToRectangle3d_Secondary(CType(data, PolyCurve).ToNurbsCurve().Points.ControlPolygon(), rc)

        Case GH_TypeLib.id_gh_curve
          Dim crv = CType(data, GH_Curve)
          If crv.Value Is Nothing Then Return False
          Return ToRectangle3d_Secondary(crv.Value.ToNurbsCurve().Points.ControlPolygon(), rc)

        Case GH_TypeLib.id_rc_boundingbox
          Dim b = CType(data, BoundingBox)
          ' The plane origin sits at Min with world axes, and the intervals run from 0 to the
          ' width and depth. The Z extent is dropped. For example, Min (1,2,3) and Max (4,6,9)
          ' give a 3 by 4 rectangle at height 3.
          rc = New Rectangle3d(New Plane(b.Min, Vector3d.XAxis, Vector3d.YAxis), New Interval(0, b.Max.X - b.Min.X), New Interval(0, b.Max.Y - b.Min.Y))
          Return True

        Case GH_TypeLib.id_rc_box
          Dim b = CType(data, Box)
          ' The rectangle lies in the box's plane with the box's X and Y intervals. The Z interval
          ' is ignored.
          rc = New Rectangle3d(b.Plane, b.X, b.Y)
          Return True

        Case GH_TypeLib.id_gh_box
          Dim b = CType(data, GH_Box).Value
          rc = New Rectangle3d(b.Plane, b.X, b.Y)
          Return True

#If MODEL_CONTENT Then
        Case GH_TypeLib.id_gh_detailview
          Dim view = CType(data, GH_DetailView).Value
          Dim b = New Box(CType(view, GeometryBase).GetBoundingBox(True))
          ' Moving the base plane to the centre makes the intervals symmetric, so the rectangle is
          ' centred in the view's bounding box at mid height.
          b.RepositionBasePlane(b.Center)
          rc = New Rectangle3d(b.Plane, b.X, b.Y)
#End If
          Return True

#End Region

      End Select

      ' Fallback for anything ToCurve can convert: only a curve that is exactly a rectangular
      ' polyline succeeds.
      Dim crvA As Curve = Nothing
      If ToCurve(data, crvA, GH_Conversion.Both) = True Then
        Dim pline As Polyline = Nothing
        If crvA.TryGetPolyline(pline) Then
          rc = Rectangle3d.CreateFromPolyline(pline)
          If rc.IsValid Then Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Any arc that ToArc produces, including a partial one, becomes the full circle it lies on.
    ''' </summary>
    Public Shared Function ToCircle_Secondary(data As Object, ByRef rc As Circle) As Boolean
      If data Is Nothing Then Return False

      Dim arcValue As New Arc()
      If ToArc(data, arcValue, GH_Conversion.Both) Then
        rc = New Circle(arcValue)
        Return True
      End If

      Return False
    End Function

    Public Shared Function ToArc_Secondary(data As Object, ByRef rc As Arc) As Boolean
      If data Is Nothing Then Return False
      Select Case GetTypeId(data.GetType())

#Region "Geometry"
        Case GH_TypeLib.id_rc_circle
          Dim circ = CType(data, Circle)
          ' A circle becomes a closed arc spanning the full angle interval from 0 to 2π.
          rc = New Arc(circ, New Interval(0, Math.PI * 2))
          Return True

        Case GH_TypeLib.id_gh_circle
          Dim circ = CType(data, GH_Circle).Value
          rc = New Arc(circ, New Interval(0, Math.PI * 2))
          Return True
#End Region

      End Select

      ' Fallback: the converted curve must match an arc within comp_tolerance.
      Dim crvB As Curve = Nothing
      If ToCurve(data, crvB, GH_Conversion.Both) = True Then
        If crvB.TryGetArc(rc, comp_tolerance) Then
          Return True
        End If

        ' A PolyCurve gets a second attempt after being converted to a single NURBS curve.
        If TypeOf crvB Is PolyCurve Then
          crvB = crvB.ToNurbsCurve()
          If crvB.TryGetArc(rc, comp_tolerance) Then Return True
        End If
      End If

      Return False
    End Function

    ''' <summary>
    ''' Builds curve objects from geometric primitives, from ids of Rhino document objects, and from
    ''' breps, extrusions and surfaces by taking their outer boundary. A boundary counts only when
    ''' it joins into a single curve.
    ''' </summary>
    Public Shared Function ToCurve_Secondary(data As Object, ByRef rc As Curve) As Boolean
      If data Is Nothing Then Return False
      Select Case GetTypeId(data.GetType())

#Region "Geometry"
        Case GH_TypeLib.id_rc_line
          Dim ln = CType(data, Line)
          Dim crv = New LineCurve(ln)
          ' The domain is reset to 0..1, so a parameter equals the fraction of the line's length.
          ' For example, t = 0.5 is the midpoint.
          crv.Domain = New Interval(0, 1)
          rc = crv
          Return True

        Case GH_TypeLib.id_gh_line
          Dim ln = CType(data, GH_Line).Value
          Dim crv = New LineCurve(ln)
          crv.Domain = New Interval(0, 1)
          rc = crv
          Return True

        Case GH_TypeLib.id_rc_ellipse
          Dim ell = CType(data, Ellipse)
          ' An ellipse has no dedicated curve class here, so it is returned as a NURBS curve.
          rc = ell.ToNurbsCurve()
          Return True

        Case GH_TypeLib.id_rc_circle
          Dim circ = CType(data, Circle)
          rc = New ArcCurve(circ)
          Return True

        Case GH_TypeLib.id_gh_circle
          Dim circ = CType(data, GH_Circle).Value
          rc = New ArcCurve(circ)
          Return True

        Case GH_TypeLib.id_rc_arc
          Dim arcValue = CType(data, Arc)
          rc = New ArcCurve(arcValue)
          Return True

        Case GH_TypeLib.id_gh_arc
          Dim arcValue = CType(data, GH_Arc).Value
          rc = New ArcCurve(arcValue)
          Return True

        Case GH_TypeLib.id_rc_rectangle
          Dim r3dA = CType(data, Rectangle3d)
          rc = New PolylineCurve(r3dA.ToPolyline())
          Return True

        Case GH_TypeLib.id_gh_rectangle
          Dim r3dA = CType(data, GH_Rectangle).Value
          rc = New PolylineCurve(r3dA.ToPolyline())
          Return True

        Case GH_TypeLib.id_rc_polyline
          Dim pline = CType(data, Polyline)
          rc = New PolylineCurve(pline)
          Return True

        Case GH_TypeLib.id_guid
          Dim id = CType(data, Guid)
          ' The id is looked up in the active Rhino document. Curve objects are duplicated so the
          ' result does not share the document's instance. Other object types recurse with their
          ' geometry, so a brep object yields its naked boundary.
          Dim rh_obj = Instances.ActiveRhinoDoc.Objects.Find(id)
          If rh_obj Is Nothing Then Return False
          If rh_obj.ObjectType = DocObjects.ObjectType.Curve Then
            rc = CType(rh_obj.Geometry, Curve).DuplicateCurve()
            Return True
          End If
          Return ToCurve_Secondary(rh_obj.Geometry, rc)

        Case GH_TypeLib.id_gh_guid
          Dim guidValue = CType(data, GH_Guid).Value
          Dim rh_obj = Instances.ActiveRhinoDoc.Objects.Find(guidValue)
          If rh_obj Is Nothing Then Return False
          If rh_obj.ObjectType = DocObjects.ObjectType.Curve Then
            rc = CType(rh_obj.Geometry, Curve).DuplicateCurve()
            Return True
          End If
          Return ToCurve_Secondary(rh_obj.Geometry, rc)

        Case GH_TypeLib.id_rc_brep
          Dim crv = BrepToCurve(CType(data, Brep))
          ' Exit Select leaves the Select and reaches Return False, the same outcome as an
          ' explicit failure.
          If crv Is Nothing Then Exit Select
          rc = crv
          Return True

        Case GH_TypeLib.id_gh_brep
          Dim brp = CType(data, GH_Brep).Value
          If brp Is Nothing Then Exit Select
          Dim crv = BrepToCurve(brp)
          If crv Is Nothing Then Exit Select
          rc = crv
          Return True

        Case GH_TypeLib.id_rc_extrusion
          Dim extr = CType(data, Extrusion)
          ' Only uncapped extrusions with one profile are accepted. The curve is then whatever the
          ' surface's border isocurves join into, if that is a single curve.
          If extr Is Nothing OrElse extr.CapCount <> 0 OrElse extr.ProfileCount <> 1 Then Return False

          Dim crv = SurfaceToCurve(extr.ToNurbsSurface())
          If crv Is Nothing Then Return False

          rc = crv
          Return True

        Case GH_TypeLib.id_gh_extrusion
          Dim extr = CType(data, GH_Extrusion).Value
          If extr Is Nothing OrElse extr.CapCount <> 0 OrElse extr.ProfileCount <> 1 Then Return False

          Dim crv = SurfaceToCurve(extr.ToNurbsSurface())
          If crv Is Nothing Then Return False

          rc = crv
          Return True

        Case GH_TypeLib.id_rc_surface,
               GH_TypeLib.id_rc_sumsurface,
               GH_TypeLib.id_rc_nurbssurface,
               GH_TypeLib.id_rc_revsurface,
               GH_TypeLib.id_rc_planesurface
          Dim crv = SurfaceToCurve(CType(data, Surface))
          If crv Is Nothing Then Exit Select
          rc = crv
          Return True

        Case GH_TypeLib.id_gh_surface
          ' The GH_Surface wrapper holds a Brep, so it goes through BrepToCurve rather than
          ' SurfaceToCurve.
          Dim brp = CType(data, GH_Surface).Value
          If brp IsNot Nothing Then
            Dim crv = BrepToCurve(brp)
            If crv IsNot Nothing Then
              rc = crv
              Return True
            End If
          End If

#End Region

      End Select

      Return False
    End Function

    ''' <summary>
    ''' Collects naked edges, meaning edges with exactly one trim and therefore used by one face.
    ''' These are joined at document tolerance. A closed solid has no naked edges, and a brep with a
    ''' hole joins into more than one loop, so both return Nothing.
    ''' </summary>
    Private Shared Function BrepToCurve(brep As Brep) As Curve
      Dim naked_edges = New List(Of Curve)()
      For i As Integer = 0 To brep.Edges.Count - 1
        If (brep.Edges(i).TrimCount = 1) Then naked_edges.Add(brep.Edges(i))
      Next

      If naked_edges.Count > 0 Then
        Dim rc = Curve.JoinCurves(naked_edges, Grasshopper.Utility.DocumentTolerance())
        If rc IsNot Nothing Then
          If rc.Length = 1 Then Return rc(0)
        End If
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Takes the four border isocurves: constant v at both ends of the v domain, and constant u at
    ''' both ends of the u domain. It joins them at document tolerance and returns a result only
    ''' when they form a single curve. Isocurves that come back null or invalid are skipped.
    ''' </summary>
    Private Shared Function SurfaceToCurve(srf As Surface) As Curve
      Dim edges = New List(Of Curve)()
      Dim iso = srf.IsoCurve(0, srf.Domain(1).T0)
      If iso IsNot Nothing AndAlso iso.IsValid Then edges.Add(iso)
      iso = srf.IsoCurve(0, srf.Domain(1).T1)
      If iso IsNot Nothing AndAlso iso.IsValid Then edges.Add(iso)
      iso = srf.IsoCurve(1, srf.Domain(0).T0)
      If iso IsNot Nothing AndAlso iso.IsValid Then edges.Add(iso)
      iso = srf.IsoCurve(1, srf.Domain(0).T1)
      If iso IsNot Nothing AndAlso iso.IsValid Then edges.Add(iso)

      If edges.Count > 0 Then
        Dim rc = Curve.JoinCurves(edges, Grasshopper.Utility.DocumentTolerance())
        If rc IsNot Nothing Then
          If rc.Length = 1 Then Return rc(0)
        End If
      End If

      Return Nothing
    End Function

    ''' <summary>
    ''' Produces a single Surface, so any brep input must have exactly one face. Planes and analytic
    ''' primitives are built as new surfaces.
    ''' </summary>
    Public Shared Function ToSurface_Secondary(data As Object, ByRef rc As Surface) As Boolean
      If data Is Nothing Then Return False
      Dim typeId = GetTypeId(data.GetType())
      Select Case typeId

#Region "Geometry"
        Case GH_TypeLib.id_rc_brep
          Dim brp = CType(data, Brep)
          If brp.Faces.Count <> 1 Then Exit Select
          ' DuplicateSurface returns the face's underlying surface, so trimming curves are not
          ' carried over.
          rc = brp.Faces(0).DuplicateSurface()
          Return True

        Case GH_TypeLib.id_gh_brep
          Dim brp = CType(data, GH_Brep).Value
          If brp Is Nothing Then Return False
          If brp.Faces.Count <> 1 Then Exit Select
          rc = brp.Faces(0).DuplicateSurface()
          Return True

        Case GH_TypeLib.id_rc_plane
          Dim pln = CType(data, Plane)
          ' A plane becomes a 2 by 2 square centred on its origin. Setting both domains to -1..1
          ' makes the surface parameters equal to the plane's own coordinates.
          Dim dom = New Interval(-1, 1)
          Dim temp = New PlaneSurface(pln, dom, dom)
          temp.SetDomain(0, dom)
          temp.SetDomain(1, dom)
          rc = temp
          Return True

        Case GH_TypeLib.id_gh_plane
          Dim pln = CType(data, GH_Plane).Value
          Dim dom = New Interval(-1, 1)
          Dim temp = New PlaneSurface(pln, dom, dom)
          temp.SetDomain(0, dom)
          temp.SetDomain(1, dom)
          rc = temp
          Return True

        Case GH_TypeLib.id_rc_sphere
          Dim sph = CType(data, Sphere)
          Dim trg = sph.ToRevSurface()
          rc = trg
          ' ToRevSurface can return Nothing, so the result is reported from the output rather than
          ' assumed.
          Return rc IsNot Nothing

        Case GH_TypeLib.id_rc_torus
          Dim tor = CType(data, Torus)
          Dim trg = tor.ToRevSurface()
          rc = trg
          Return rc IsNot Nothing

        Case GH_TypeLib.id_rc_cone
          Dim con = CType(data, Cone)
          Dim trg = con.ToRevSurface()
          rc = trg
          Return rc IsNot Nothing

        Case GH_TypeLib.id_guid,
               GH_TypeLib.id_gh_guid
          Dim guid_s As Guid
          If typeId = GH_TypeLib.id_guid Then
            guid_s = CType(data, Guid)
          Else
            guid_s = CType(data, GH_Guid).Value
          End If
          ' The ObjRef is built from the id alone with no document. Its Brep accessor yields
          ' Nothing when the object has no brep form, and multi-face breps fall through to Return
          ' False.
          Dim rh_obj = New DocObjects.ObjRef(CType(Nothing, RhinoDoc), guid_s)
          Dim brp = rh_obj.Brep()
          If brp Is Nothing Then Return False
          If brp.Faces.Count = 1 Then
            rc = brp.Faces(0).DuplicateSurface()
            Return True
          End If

#End Region

      End Select

      Return False
    End Function

    ''' <summary>
    ''' Handles surfaces, boxes, planes, primitives, extrusions, SubDs, document ids, rectangles and
    ''' hatches directly. Other data goes through ToCurve and is accepted only as a closed outline
    ''' that can be filled.
    ''' </summary>
    Public Shared Function ToBrep_Secondary(data As Object, ByRef rc As Brep) As Boolean
      If data Is Nothing Then Return False
      Dim typeId As Guid = GetTypeId(data.GetType())

      Select Case typeId
        Case GH_TypeLib.id_rc_surface,
               GH_TypeLib.id_rc_sumsurface,
               GH_TypeLib.id_rc_revsurface,
               GH_TypeLib.id_rc_planesurface,
               GH_TypeLib.id_rc_nurbssurface
          Dim srf As Surface = CType(data, Surface)
          rc = srf.ToBrep()
          Return rc IsNot Nothing

        Case GH_TypeLib.id_rc_boundingbox
          ' Wrapping the box in GH_Box reuses its Brep conversion instead of building the faces
          ' here.
          Dim temp = New GH_Box(CType(data, BoundingBox))
          rc = temp.Brep()
          Return rc IsNot Nothing

        Case GH_TypeLib.id_rc_box
          Dim temp = New GH_Box(CType(data, Box))
          rc = temp.Brep()
          Return rc IsNot Nothing

        Case GH_TypeLib.id_gh_box
          Dim temp = CType(data, GH_Box).Brep()
          rc = temp
          Return rc IsNot Nothing

        Case GH_TypeLib.id_gh_surface
          Dim brp = CType(data, GH_Surface).Value
          If brp Is Nothing Then Return False
          rc = brp
          Return True

        Case GH_TypeLib.id_rc_plane
          Dim pln = CType(data, Plane)
          ' The same 2 by 2 square as in ToSurface_Secondary, with parameters equal to plane
          ' coordinates.
          Dim int = New Interval(-1, 1)
          Dim temp = New PlaneSurface(pln, int, int)
          temp.SetDomain(0, int)
          temp.SetDomain(1, int)
          rc = temp.ToBrep()
          Return True

        Case GH_TypeLib.id_gh_plane
          Dim pln = CType(data, GH_Plane).Value
          Dim int = New Interval(-1, 1)
          Dim temp = New PlaneSurface(pln, int, int)
          temp.SetDomain(0, int)
          temp.SetDomain(1, int)
          rc = temp.ToBrep()
          Return True

        Case GH_TypeLib.id_rc_sphere
          Dim sp As Sphere = CType(data, Sphere)
          Dim srf As Surface = sp.ToRevSurface()
          If srf IsNot Nothing Then
            rc = srf.ToBrep()
            Return True
          End If
          ' If the revolved form is unavailable, a NURBS sphere is tried before giving up.
          srf = sp.ToNurbsSurface()
          If srf IsNot Nothing Then
            rc = srf.ToBrep()
            Return True
          End If
          Return False

        Case GH_TypeLib.id_rc_torus
          Dim srf As Surface = CType(data, Torus).ToRevSurface()
          If srf Is Nothing Then Return False
          rc = srf.ToBrep()
          Return True

        Case GH_TypeLib.id_rc_cone
          Dim srf As Surface = CType(data, Cone).ToRevSurface()
          If srf Is Nothing Then Return False
          rc = srf.ToBrep()
          ' The revolved cone is open at its base. CapPlanarHoles closes it; if capping returns
          ' Nothing, the open brep is kept and still reported as success.
          Dim capped = rc.CapPlanarHoles(0)
          If capped IsNot Nothing Then rc = capped
          Return True

        Case GH_TypeLib.id_rc_extrusion
          rc = CType(CType(data, Extrusion), Surface).ToBrep()
          Return True

        Case GH_TypeLib.id_gh_extrusion
          Dim extr = CType(data, GH_Extrusion)
          If extr.Value Is Nothing Then Return False
          rc = CType(extr.Value, Surface).ToBrep()
          Return True

        Case GH_TypeLib.id_rc_subd
          ' SubD conversion uses the DefaultUnpacked options.
          rc = CType(data, SubD).ToBrep(SubDToBrepOptions.DefaultUnpacked)
          Return True

        Case GH_TypeLib.id_gh_subd
          Dim subdGoo = CType(data, GH_SubD)
          If subdGoo.Value Is Nothing Then Return False
          rc = subdGoo.Value.ToBrep(SubDToBrepOptions.DefaultUnpacked)
          Return True

        Case GH_TypeLib.id_guid,
               GH_TypeLib.id_gh_guid
          Dim guid_s As Guid
          If typeId = GH_TypeLib.id_guid Then
            guid_s = CType(data, Guid)
          Else
            guid_s = CType(data, GH_Guid).Value
          End If
          Dim rh_obj = New DocObjects.ObjRef(CType(Nothing, RhinoDoc), guid_s)
          Dim brp = rh_obj.Brep()
          If brp Is Nothing Then Return False
          ' The brep is duplicated so the caller can change it without affecting the geometry the
          ' ObjRef reads.
          rc = brp.DuplicateBrep()
          Return True

        Case GH_TypeLib.id_rc_rectangle
          Dim pl = CType(data, Rectangle3d)
          If pl.IsValid = False Then Return False
          ' Rectangles with an area below 1e-12 are rejected, which excludes zero-width or
          ' collapsed rectangles.
          If pl.Area < 0.000000000001 Then Return False
          ' The plane surface takes the rectangle's own plane and intervals, so the face covers
          ' exactly the rectangle.
          Dim psrf = New PlaneSurface(pl.Plane, pl.X, pl.Y)
          rc = psrf.ToBrep()
          Return True

        Case GH_TypeLib.id_gh_rectangle
          Return ToBrep_Secondary(CType(data, GH_Rectangle).Value, rc)

        Case GH_TypeLib.id_rc_hatch
          Dim htch = CType(data, Hatch)
          rc = htch.ToBrep()
          ' ShrinkFaces reduces each underlying surface to the region near its trims.
          If rc IsNot Nothing Then rc.Faces.ShrinkFaces()
          Return rc IsNot Nothing

#If MODEL_CONTENT Then
        Case GH_TypeLib.id_gh_hatch
          Dim htch = CType(data, GH_Hatch)
          rc = If(htch.Value Is Nothing, Nothing, htch.Value.ToBrep())
          If rc IsNot Nothing Then rc.Faces.ShrinkFaces()
          Return rc IsNot Nothing
#End If
      End Select

      ' Closed curves only. Polylines first have collinear segments merged at 0.1 degrees. A
      ' closed polyline repeats its start point, so a count of 4 is a triangle and 5 is a
      ' quadrilateral; each becomes a corner-point brep at 1e-12 tolerance.
      Dim crv As Curve = Nothing
      If ToCurve(data, crv, GH_Conversion.Both) Then
        If crv.IsClosed = False Then Return False
        Dim pl As Polyline = Nothing
        If crv.TryGetPolyline(pl) Then
          pl.MergeColinearSegments(RhinoMath.ToRadians(0.1), True)
          If pl.Count = 4 Then
            rc = Brep.CreateFromCornerPoints(pl(0), pl(1), pl(2), 0.000000000001)
            Return rc IsNot Nothing
          End If
          If pl.Count = 5 Then
            rc = Brep.CreateFromCornerPoints(pl(0), pl(1), pl(2), pl(3), 0.000000000001)
            Return rc IsNot Nothing
          End If
        End If

        ' Any other closed curve that is planar within 0.001 is filled with CreatePlanarBreps at
        ' 0.01 tolerance. Success requires exactly one resulting brep.
        If crv.IsPlanar(0.001) Then
          Dim crvlst = New Rhino.Collections.CurveList(1)
          crvlst.Add(crv)
          Dim breps = Brep.CreatePlanarBreps(crvlst, 0.01)
          If breps IsNot Nothing AndAlso breps.Length = 1 Then
            rc = breps(0)
            Return True
          End If
        End If
      End If

      Return False
    End Function

#End Region

  End Class
End Namespace
