' Secondary conversions of GH_Convert turn loosely related inputs into Rhino geometry. Each
' *_Secondary function reads a type id from GetTypeId and either switches on the GH_TypeLib ids or
' chains other To* conversions, reporting success through its Boolean result while writing the
' converted value into the ByRef rc. Document object ids, given as a bare Guid or a GH_Guid, are
' resolved through an ObjRef and the geometry found is duplicated. The later To* functions are
' dispatchers that route a GH_Conversion level to the matching _Primary or _Secondary function,
' trying Primary first when the level is Both. ToPointCloud_Secondary and ToLight_Secondary call
' these dispatchers in a fixed order, so the first interpretation that succeeds decides the
' result.
Imports Grasshopper.Kernel.Types

Imports Rhino.DocObjects
Imports Rhino.Geometry

Namespace Grasshopper.Kernel
  Partial Public NotInheritable Class GH_Convert

#Region " Geometry Conversions "

#Region " ToExtrusion "

    ''' <summary>
    ''' Attempts to convert input data to an <see cref="Extrusion"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    Public Shared Function ToExtrusion_Secondary(data As Object, ByRef rc As Extrusion) As Boolean
      ' A null input is rejected before GetType is called on it.
      If data Is Nothing Then
        Return False
      End If

      Select Case GetTypeId(data.GetType())
        ' A raw Guid and a GH_Guid wrapper share one case, so the type id is read again to pick
        ' the right cast.
        Case GH_TypeLib.id_guid, GH_TypeLib.id_gh_guid
          Dim id As Guid
          If GetTypeId(data.GetType()) = GH_TypeLib.id_guid Then
            id = CType(data, Guid)
          Else
            id = CType(data, GH_Guid).Value
          End If

          ' The id is looked up through an ObjRef. If no object is found, the null-conditional
          ' leaves geom as Nothing, and geometry that is not an Extrusion leaves the Select and
          ' returns False.
          Dim objref As New ObjRef(Nothing, id)
          Dim geom As GeometryBase = objref.Object()?.Geometry
          Dim extr As Extrusion = TryCast(geom, Extrusion)
          If extr Is Nothing Then Exit Select
          ' A duplicate is handed back, so later edits to rc do not touch the geometry held by the
          ' document object.
          rc = TryCast(extr.Duplicate(), Extrusion)
          Return True

        Case GH_TypeLib.id_rc_box
          ' A failed TryGetExtrusion exits the Select and reaches the final Return False.
          If Not CType(data, Box).TryGetExtrusion(rc) Then Exit Select
          Return True

        Case GH_TypeLib.id_gh_box
          If Not CType(data, GH_Box).Value.TryGetExtrusion(rc) Then Exit Select
          Return True

        ' Surface and Brep inputs, bare or wrapped, succeed only when TryGetExtrusion recognises
        ' the shape as an extrusion. Any other shape falls through to False.
        Case GH_TypeLib.id_rc_surface
          Dim srf As Surface = CType(data, Surface)
          If Not srf.TryGetExtrusion(rc) Then Exit Select
          Return True

        Case GH_TypeLib.id_gh_surface
          ' GH_Surface holds a Brep as its Value, so the Brep overload of TryGetExtrusion is used
          ' here.
          Dim srf As Brep = CType(data, GH_Surface).Value
          If Not srf.TryGetExtrusion(rc) Then Exit Select
          Return True

        Case GH_TypeLib.id_rc_brep
          Dim brp As Brep = CType(data, Brep)
          If Not brp.TryGetExtrusion(rc) Then Exit Select
          Return True

        Case GH_TypeLib.id_gh_brep
          Dim brp As Brep = CType(data, GH_Brep).Value
          If Not brp.TryGetExtrusion(rc) Then Exit Select
          Return True

      End Select

      ' Every type id not listed, and every case that exits the Select, ends here.
      Return False
    End Function

#End Region

#Region " ToSubD "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="SubD"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    Public Shared Function ToSubD_Secondary(data As Object, ByRef rc As SubD) As Boolean
      If data Is Nothing Then
        Return False
      End If

      Select Case GetTypeId(data.GetType())

        Case GH_TypeLib.id_gh_surface
          ' Only the wrapper's Face is fitted, using SubDFriendlyFit. Success depends only on
          ' whether CreateFromSurface returned an object.
          Dim srf As Surface = CType(data, GH_Surface).Face
          If srf Is Nothing Then Return False
          rc = SubD.CreateFromSurface(srf, SubDFromSurfaceMethods.SubDFriendlyFit, True)
          Return rc IsNot Nothing

        Case GH_TypeLib.id_gh_brep
          Dim brp As Brep = CType(data, GH_Brep).Value
          ' Only the first face of the Brep is fitted, so a multi-face Brep yields a SubD built
          ' from that single face.
          Dim srf As Surface = brp?.Faces(0)
          If srf Is Nothing Then Return False
          rc = SubD.CreateFromSurface(srf, SubDFromSurfaceMethods.SubDFriendlyFit, True)
          Return rc IsNot Nothing

        Case GH_TypeLib.id_rc_sphere
          Dim sph As Sphere = CType(data, Sphere)
          ' The sphere is first turned into a NURBS surface because CreateFromSurface takes a
          ' Surface.
          rc = SubD.CreateFromSurface(sph.ToNurbsSurface(), SubDFromSurfaceMethods.SubDFriendlyFit, True)
          Return rc IsNot Nothing

        Case GH_TypeLib.id_rc_torus
          Return False

        Case GH_TypeLib.id_rc_cone
          Return False

        Case GH_TypeLib.id_guid, GH_TypeLib.id_gh_guid
          Dim id As Guid
          If GetTypeId(data.GetType()) = GH_TypeLib.id_guid Then
            id = CType(data, Guid)
          Else
            id = CType(data, GH_Guid).Value
          End If

          ' The referenced object's SubD is duplicated. An object that is not a SubD leaves the
          ' Select and returns False.
          Dim objref As New ObjRef(Nothing, id)
          Dim subD_ As SubD = objref.SubD()
          If subD_ Is Nothing Then Exit Select
          rc = TryCast(subD_.Duplicate(), SubD)
          Return True

        Case GH_TypeLib.id_rc_mesh
          Dim msh As Mesh = CType(data, Mesh)
          ' Meshes are converted with Smooth creation options, and a Nothing result counts as
          ' failure.
          rc = SubD.CreateFromMesh(msh, SubDCreationOptions.Smooth)
          Return rc IsNot Nothing

        Case GH_TypeLib.id_gh_mesh
          Dim gMesh As GH_Mesh = CType(data, GH_Mesh)
          ' A GH_Mesh that holds no mesh is rejected before CreateFromMesh is called.
          If gMesh.Value Is Nothing Then Return False
          rc = SubD.CreateFromMesh(gMesh.Value, SubDCreationOptions.Smooth)
          Return rc IsNot Nothing

      End Select

      Return False
    End Function

#End Region

#Region " ToMesh "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Mesh"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    Public Shared Function ToMesh_Secondary(data As Object, ByRef rc As Mesh) As Boolean
      If data Is Nothing Then
        Return False
      End If

      Select Case GetTypeId(data.GetType())
        ' Bounding boxes and boxes are wrapped in a GH_Box, so that its Mesh method builds the
        ' result for all three box cases.
        Case GH_TypeLib.id_rc_boundingbox
          Dim bbox As BoundingBox = CType(data, BoundingBox)
          rc = (New GH_Box(bbox)).Mesh()
          Return True

        Case GH_TypeLib.id_rc_box
          Dim temp As Box = CType(data, Box)
          rc = (New GH_Box(temp)).Mesh()
          Return True

        Case GH_TypeLib.id_gh_box
          Dim gBox As GH_Box = CType(data, GH_Box)
          rc = gBox.Mesh()
          Return True

        Case GH_TypeLib.id_rc_plane
          Dim temp As Plane = CType(data, Plane)
          ' A plane becomes a single quad covering 0 to 1 along its X and Y axes, with one face in
          ' each direction. For the world XY plane the corners are (0,0,0) and (1,1,0).
          rc = Mesh.CreateFromPlane(temp, New Interval(0, 1), New Interval(0, 1), 1, 1)
          Return True

        Case GH_TypeLib.id_gh_plane
          Dim temp As Plane = CType(data, GH_Plane).Value
          rc = Mesh.CreateFromPlane(temp, New Interval(0, 1), New Interval(0, 1), 1, 1)
          Return True

        Case GH_TypeLib.id_rc_subd
          Dim subD_ As SubD = CType(data, SubD)
          ' SubDs are meshed from their control net, not from their limit surface.
          rc = Mesh.CreateFromSubDControlNet(subD_)
          Return True

        Case GH_TypeLib.id_gh_subd
          Dim gSubD As GH_SubD = CType(data, GH_SubD)
          If gSubD.Value Is Nothing Then Return False
          rc = Mesh.CreateFromSubDControlNet(gSubD.Value)
          Return True

        Case GH_TypeLib.id_rc_extrusion
          Dim extr As Extrusion = CType(data, Extrusion)
          ' Extrusions are meshed with the default meshing parameters.
          rc = Mesh.CreateFromExtrusion(extr, MeshingParameters.Default)
          Return True

        Case GH_TypeLib.id_gh_extrusion
          Dim extr As GH_Extrusion = CType(data, GH_Extrusion)
          If extr.Value Is Nothing Then Return False
          rc = Mesh.CreateFromExtrusion(extr.Value, MeshingParameters.Default)
          Return True

        Case GH_TypeLib.id_guid, GH_TypeLib.id_gh_guid
          Dim id As Guid
          If GetTypeId(data.GetType()) = GH_TypeLib.id_guid Then
            id = CType(data, Guid)
          Else
            id = CType(data, GH_Guid).Value
          End If

          ' ObjRef.Mesh gives the referenced object's mesh, which is copied with DuplicateMesh
          ' before it is returned.
          Dim objref As New ObjRef(Nothing, id)
          Dim mesh_ As Mesh = objref.Mesh
          If mesh_ Is Nothing Then Exit Select
          rc = mesh_.DuplicateMesh
          Return True

        ' All surface and brep forms are first normalised to a Brep through ToBrep at both levels,
        ' so one meshing path serves all four type ids.
        Case GH_TypeLib.id_rc_surface, GH_TypeLib.id_rc_brep, GH_TypeLib.id_gh_surface, GH_TypeLib.id_gh_brep
          Dim brp As Brep = Nothing
          Dim succeeded = ToBrep(data, brp, GH_Conversion.Both)
          If Not succeeded Then Exit Select

          ' CreateFromBrep may return several meshes. Zero counts as failure, a single mesh is
          ' returned as is, and several are appended into one new Mesh.
          Dim mshs() As Mesh = Mesh.CreateFromBrep(brp, MeshingParameters.Default)
          If mshs.Length = 0 Then
            Return False
          ElseIf mshs.Length = 1 Then
            rc = mshs(0)
            Return True
          Else
            rc = New Mesh()
            rc.Append(mshs)
            Return True
          End If

        Case Else
          ' Any other type is tried as a curve. Only closed curves that are planar within 0.001
          ' are filled with a planar boundary mesh, built with a tolerance of 0.01; open or
          ' non-planar curves fall through to False.
          Dim crv As Curve = Nothing
          If ToCurve(data, crv, GH_Conversion.Both) Then
            If crv.IsClosed AndAlso crv.IsPlanar(0.001) Then
              rc = Mesh.CreateFromPlanarBoundary(crv, MeshingParameters.Default, 0.01)
              Return rc IsNot Nothing
            End If
          End If

      End Select

      Return False
    End Function

#End Region

#Region " ToPointCloud "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="PointCloud"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    Public Shared Function ToPointCloud_Secondary(data As Object, ByRef rc As PointCloud) As Boolean
      If data Is Nothing Then
        Return False
      End If

      ' Conversions are tried in a fixed order and the first to succeed wins: point, plane, mesh,
      ' brep at primary level, curve, SubD, then brep at secondary level.
      Dim pPt As New Point3d()
      If ToPoint3d(data, pPt, GH_Conversion.Primary) Then
        rc = New PointCloud() From {
          pPt
        }
        Return True
      End If

      Dim pPlane As New Plane()
      ' A plane yields a one-point cloud at its origin, with the plane normal stored as that
      ' point's normal.
      If ToPlane(data, pPlane, GH_Conversion.Primary) Then
        rc = New PointCloud() From {
          {pPlane.Origin, pPlane.Normal}
        }
        Return True
      End If

      Dim mesh_ As Mesh = Nothing
      If ToMesh(data, mesh_, GH_Conversion.Primary) Then
        rc = PointCloud.CreateFromMesh(mesh_)
        Return True
      End If

      Dim brp As Brep = Nothing
      ' The result of this primary Brep attempt is not tested. Instead, a non-Nothing brp
      ' afterwards skips the curve and SubD branches and sends the input to the face sampling
      ' below.
      ToBrep(data, brp, GH_Conversion.Primary)

      Dim crv As Curve = Nothing
      If brp Is Nothing Then
        If ToCurve(data, crv, GH_Conversion.Both) Then
          rc = New PointCloud()

          ' Grab points from curve
          Dim nc As NurbsCurve = TryCast(crv, NurbsCurve)
          ' A curve that is not already NURBS is converted, so its Greville points can be read.
          If nc Is Nothing Then
            nc = crv.ToNurbsCurve()
          End If

          Dim cp As Integer = nc.Points.Count
          Dim cr As Boolean = If(nc.IsClosed, True, False)
          ' Closed curves skip index 0, and periodic curves drop their last Degree-1 indices, so
          ' wrapped control points are not sampled twice. For a periodic cubic with 7 control
          ' points, cr is True and pr is 2, so the loop runs from 1 to 4 and adds four points; an
          ' open cubic with 5 points runs from 0 to 4.
          Dim pr As Integer = If(nc.IsPeriodic, nc.Degree - 1, 0)

          For pi As Integer = If(cr, 1, 0) To cp - 1 - pr
            rc.Add(nc.GrevillePoint(pi))
          Next

          Return True
        End If
      End If

      If brp Is Nothing Then
        Dim subD_ As SubD = Nothing
        ' The SubD is taken from a GH_SubD wrapper first, and then from a bare SubD.
        Dim gSubD As GH_SubD = TryCast(data, GH_SubD)
        If gSubD IsNot Nothing Then subD_ = gSubD.Value
        If subD_ Is Nothing Then subD_ = TryCast(data, SubD)
        If subD_ IsNot Nothing Then
          rc = New PointCloud()

          ' Normals come from a mesh of the control net. Each SubD vertex is matched to its
          ' closest mesh point, first within SqrtEpsilon and then again with a maximum distance of
          ' 0.
          Dim m As Mesh = Mesh.CreateFromSubDControlNet(subD_)
          Dim v As SubDVertex = subD_.Vertices.First
          Do While v IsNot Nothing
            Dim mPt As MeshPoint = m.ClosestMeshPoint(v.ControlNetPoint, Rhino.RhinoMath.SqrtEpsilon)
            If mPt Is Nothing Then
              mPt = m.ClosestMeshPoint(v.ControlNetPoint, 0)
            End If
            If mPt IsNot Nothing Then
              ' The stored location is the vertex's point on the limit surface, while the normal
              ' is sampled near its control-net position. A vertex with no mesh match is added
              ' without a normal.
              rc.Add(v.SurfacePoint(), m.NormalAt(mPt))
            Else
              rc.Add(v.SurfacePoint())
            End If
            ' Vertices are walked as a linked list, starting at First, until Next returns Nothing.
            v = v.Next
          Loop

          Return True
        End If
      End If

      ' If the primary Brep attempt failed and no curve or SubD matched, a secondary Brep
      ' conversion is tried last. OrElse keeps it from running when brp is already set.
      If brp IsNot Nothing OrElse ToBrep(data, brp, GH_Conversion.Secondary) Then
        rc = New PointCloud()

        ' Each face samples the Greville grid of its underlying NURBS surface. Trims are not
        ' consulted, so points can lie outside the trimmed face.
        For fI As Integer = 0 To brp.Faces.Count - 1
          Dim brpF As BrepFace = brp.Faces(fI)
          Dim brpFS As Surface = brp.Surfaces(brpF.SurfaceIndex)
          Dim brpFN As NurbsSurface = TryCast(brpFS, NurbsSurface)
          If brpFN Is Nothing Then
            brpFN = brpFS.ToNurbsSurface()
          End If

          Dim cpU, cpV As Integer
          Dim crU, crV_ As Boolean
          Dim prU, prV As Integer

          cpU = brpFN.Points.CountU
          cpV = brpFN.Points.CountV

          ' The same closed and periodic skipping used in the curve case is applied separately in
          ' U and in V.
          crU = If(brpFN.IsClosed(0), True, False)
          crV_ = If(brpFN.IsClosed(1), True, False)

          prU = If(brpFN.IsPeriodic(0), brpFN.Degree(0) - 1, 0)
          prV = If(brpFN.IsPeriodic(1), brpFN.Degree(1) - 1, 0)

          For vI As Integer = If(crV_, 1, 0) To cpV - 1 - prV
            For uI As Integer = If(crU, 1, 0) To cpU - 1 - prU
              Dim uv As Point2d = brpFN.Points.GetGrevillePoint(uI, vI)
              ' Greville points are parameter values. They are evaluated on the NURBS surface for
              ' the location and on the BrepFace for the normal.
              rc.Add(brpFN.PointAt(uv.X, uv.Y), brpF.NormalAt(uv.X, uv.Y))
            Next
          Next
        Next

        Return True
      End If

      Return False
    End Function

#End Region

#Region " ToHatch "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Hatch"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    Public Shared Function ToHatch_Secondary(data As Object, ByRef rc As Hatch) As Boolean
      ' No input is converted to a hatch; every call reports failure and leaves rc as it was.
      Return False
    End Function

#End Region

#Region " ToTextDot "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="TextDot"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    Public Shared Function ToTextDot_Secondary(data As Object, ByRef rc As TextDot) As Boolean
      ' Every call returns False, so no input becomes a TextDot at the secondary level.
      Return False
    End Function

#End Region

#Region " ToTextEntity "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="TextEntity"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    Public Shared Function ToTextEntity_Secondary(data As Object, ByRef rc As TextEntity) As Boolean
      Return False
    End Function

#End Region

#Region " ToLeader "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Leader"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    Public Shared Function ToLeader_Secondary(data As Object, ByRef rc As Leader) As Boolean
      Return False
    End Function

#End Region

#Region " ToDimension "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Dimension"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    Public Shared Function ToDimension_Secondary(data As Object, ByRef rc As Dimension) As Boolean
      Return False
    End Function

#End Region

#Region " ToAnnotation_Secondary "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="AnnotationBase"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    Public Shared Function ToAnnotationBase_Secondary(data As Object, ByRef rc As AnnotationBase) As Boolean
      ' Like the other annotation converters above, this reports failure for every input.
      Return False
    End Function

#End Region

#Region " ToClippingPlane "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Rhino.Geometry.ClippingPlaneSurface"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    Public Shared Function ToClippingPlane_Secondary(data As Object, ByRef rc As ClippingPlaneSurface) As Boolean
      If data Is Nothing Then
        Return False
      End If

      ' Only a bare Plane id is handled. Every other type, including a GH_Plane wrapper, returns
      ' False.
      Select Case GetTypeId(data.GetType())
        Case GH_TypeLib.id_rc_plane
          Dim temp As Plane = CType(data, Plane)

          ' The same -1 to 1 interval serves as the extent in both directions, giving a 2 by 2
          ' square centred on the plane origin.
          Dim uv As New Interval(-1, 1)

          Dim srf As New PlaneSurface(temp, uv, uv)
          ' SetDomain then pins both parameter domains to that same -1 to 1 range.
          srf.SetDomain(0, uv)
          srf.SetDomain(1, uv)

          rc = New ClippingPlaneSurface(srf)
          Return True

      End Select

      Return False
    End Function

#End Region

#Region " ToLight "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Rhino.Geometry.Light"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    Public Shared Function ToLight_Secondary(data As Object, ByRef rc As Light) As Boolean
      If data Is Nothing Then
        Return False
      End If

      ' The first interpretation that succeeds decides the light style, tried in this order:
      ' point, vector, line, circle, rectangle, then plane.
      Dim pt As New Point3d()
      If ToPoint3d(data, pt, GH_Conversion.Primary) Then
        rc = New Light() With {
          .LightStyle = LightStyle.WorldPoint,
          .Location = pt
        }
        Return True
      End If

      Dim vc As New Vector3d()
      ' A vector carries only a direction, so this directional light gets no location here.
      If ToVector3d(data, vc, GH_Conversion.Primary) Then
        rc = New Light() With {
          .LightStyle = LightStyle.WorldDirectional,
          .Direction = vc
        }
        Return True
      End If

      Dim lx As New Line()
      ' The linear light starts at the line's start point, and both Direction and Length receive
      ' the full vector from start to end.
      If ToLine(data, lx, GH_Conversion.Both) Then
        rc = New Light() With {
          .LightStyle = LightStyle.WorldLinear,
          .Location = lx.From,
          .Direction = lx.Direction,
          .Length = lx.Direction
        }
        rc.Width = rc.PerpendicularDirection * lx.Length / 20.0
        Return True
      End If

      Dim cr As New Circle()
      ' The spot sits on the circle's normal at height sqrt(3)·r and is aimed back at the centre.
      ' With a half angle of 30 degrees, the cone's base radius is sqrt(3)·r·tan(30°) = r, so for
      ' r = 2 the light is about 3.46 above the centre and its cone just meets the circle.
      If ToCircle(data, cr, GH_Conversion.Both) Then
        rc = New Light() With {
          .LightStyle = LightStyle.WorldSpot,
          .Location = cr.Plane.Origin + cr.Plane.Normal * Math.Sqrt(3.0) * cr.Radius,
          .Direction = -cr.Plane.Normal * Math.Sqrt(3.0) * cr.Radius,
          .SpotAngleRadians = Rhino.RhinoMath.ToRadians(60.0) * 0.5,
          .HotSpot = 0.5
        }
        Return True
      End If

      Dim rc_ As New Rectangle3d()
      If ToRectangle3d(data, rc_, GH_Conversion.Both) Then
        ' The rectangle's corner at PointAt(0,0) anchors the light. Length and Width span the
        ' plane's X and Y axes, scaled by the rectangle's width and height, and the light shines
        ' against the plane normal.
        rc = New Light() With {
          .LightStyle = LightStyle.WorldRectangular,
          .Location = rc_.PointAt(0, 0),
          .Direction = -rc_.Plane.Normal,
          .Length = rc_.Plane.XAxis * rc_.Width,
          .Width = rc_.Plane.YAxis * rc_.Height
        }
        Return True
      End If

      Dim pl As New Plane()
      ' A plane is tried last and gives a directional light at its origin, pointing against the
      ' normal. Because it follows the point and vector checks, inputs that pass either of those
      ' never reach it.
      If ToPlane(data, pl, GH_Conversion.Primary) Then
        rc = New Light() With {
          .LightStyle = LightStyle.WorldDirectional,
          .Location = pl.Origin,
          .Direction = -pl.Normal
        }
        Return True
      End If

      Return False
    End Function

#End Region

#End Region


#Region " Primitive Conversions "

#Region " ToInterval "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Interval"/> struct.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    ''' <param name="conversion_level">Conversion level.</param>
    Public Shared Function ToInterval(data As Object, ByRef rc As Interval, conversion_level As GH_Conversion) As Boolean
      ' Primary and Secondary each call one converter. Both tries the primary converter first and
      ' falls back to the secondary one only when that fails. Any other level value reaches the
      ' final Return False.
      Select Case conversion_level
        Case GH_Conversion.Primary
          Return ToInterval_Primary(data, rc)

        Case GH_Conversion.Secondary
          Return ToInterval_Secondary(data, rc)

        Case GH_Conversion.Both
          If ToInterval_Primary(data, rc) Then Return True
          If ToInterval_Secondary(data, rc) Then Return True

      End Select

      Return False
    End Function

#End Region

#Region " ToUVInterval "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="UVInterval"/> struct.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    ''' <param name="conversion_level">Conversion level.</param>
    Public Shared Function ToUVInterval(data As Object, ByRef rc As UVInterval, conversion_level As GH_Conversion) As Boolean

      ' The same Primary-then-Secondary order as ToInterval is used here.
      Select Case conversion_level
        Case GH_Conversion.Primary
          Return ToUVInterval_Primary(data, rc)

        Case GH_Conversion.Secondary
          Return ToUVInterval_Secondary(data, rc)

        Case GH_Conversion.Both
          If ToUVInterval_Primary(data, rc) Then Return True
          If ToUVInterval_Secondary(data, rc) Then Return True

      End Select

      Return False

    End Function

#End Region

#End Region

#Region " Rhino Geometry Conversions "

#Region " Matrix Conversion "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Matrix"/> object.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    ''' <param name="conversion_level">Conversion level.</param>
    Public Shared Function ToMatrix(data As Object, ByRef rc As Rhino.Geometry.Matrix, conversion_level As GH_Conversion) As Boolean

      ' The dispatch order matches ToInterval, with no conversion shared between the two levels.
      Select Case conversion_level
        Case GH_Conversion.Primary
          Return ToMatrix_Primary(data, rc)

        Case GH_Conversion.Secondary
          Return ToMatrix_Secondary(data, rc)

        Case GH_Conversion.Both
          If ToMatrix_Primary(data, rc) Then Return True
          If ToMatrix_Secondary(data, rc) Then Return True

      End Select

      Return False

    End Function

#End Region

#Region " Point3d Conversion "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Rhino.Geometry.Point3d"/> struct.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    ''' <param name="conversion_level">Conversion level.</param>
    Public Shared Function ToPoint3d(data As Object, ByRef rc As Point3d, conversion_level As GH_Conversion) As Boolean

      ' ToPointCloud_Secondary and ToLight_Secondary call this only at Primary level, so their
      ' point checks never reach ToPoint3d_Secondary.
      Select Case conversion_level
        Case GH_Conversion.Primary
          Return ToPoint3d_Primary(data, rc)

        Case GH_Conversion.Secondary
          Return ToPoint3d_Secondary(data, rc)

        Case GH_Conversion.Both
          If ToPoint3d_Primary(data, rc) Then Return True
          If ToPoint3d_Secondary(data, rc) Then Return True

      End Select

      Return False

    End Function

#End Region

#Region " Vector3d Conversion "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Vector3d"/> struct.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    ''' <param name="conversion_level">Conversion level.</param>
    Public Shared Function ToVector3d(data As Object, ByRef rc As Vector3d, conversion_level As GH_Conversion) As Boolean

      ' ToLight_Secondary asks for Primary only, so only exact vector inputs become directional
      ' lights.
      Select Case conversion_level
        Case GH_Conversion.Primary
          Return ToVector3d_Primary(data, rc)

        Case GH_Conversion.Secondary
          Return ToVector3d_Secondary(data, rc)

        Case GH_Conversion.Both
          If ToVector3d_Primary(data, rc) Then Return True
          If ToVector3d_Secondary(data, rc) Then Return True

      End Select

      Return False

    End Function

#End Region

#Region " Plane Conversion "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Rhino.Geometry.Plane"/> struct.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    ''' <param name="conversion_level">Conversion level.</param>
    Public Shared Function ToPlane(data As Object, ByRef rc As Rhino.Geometry.Plane, conversion_level As GH_Conversion) As Boolean

      ' Both ToPointCloud_Secondary and ToLight_Secondary call this at Primary level, after their
      ' point checks have failed.
      Select Case conversion_level
        Case GH_Conversion.Primary
          Return ToPlane_Primary(data, rc)

        Case GH_Conversion.Secondary
          Return ToPlane_Secondary(data, rc)

        Case GH_Conversion.Both
          If ToPlane_Primary(data, rc) Then Return True
          If ToPlane_Secondary(data, rc) Then Return True

      End Select

      Return False

    End Function

#End Region

#Region " Line Conversion "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Rhino.Geometry.Line"/> struct.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    ''' <param name="conversion_level">Conversion level.</param>
    Public Shared Function ToLine(data As Object, ByRef rc As Rhino.Geometry.Line, conversion_level As GH_Conversion) As Boolean

      ' ToLight_Secondary calls this with Both, so secondary line conversions can also produce
      ' linear lights.
      Select Case conversion_level
        Case GH_Conversion.Primary
          Return ToLine_Primary(data, rc)

        Case GH_Conversion.Secondary
          Return ToLine_Secondary(data, rc)

        Case GH_Conversion.Both
          If ToLine_Primary(data, rc) Then Return True
          If ToLine_Secondary(data, rc) Then Return True

      End Select

      Return False

    End Function

#End Region

#Region " Rectangle3d Conversion "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Rhino.Geometry.Rectangle3d"/> struct.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    ''' <param name="conversion_level">Conversion level.</param>
    Public Shared Function ToRectangle3d(data As Object, ByRef rc As Rhino.Geometry.Rectangle3d, conversion_level As GH_Conversion) As Boolean

      ' With Both, as used by ToLight_Secondary, a primary rectangle is preferred over a secondary
      ' one.
      Select Case conversion_level
        Case GH_Conversion.Primary
          Return ToRectangle3d_Primary(data, rc)

        Case GH_Conversion.Secondary
          Return ToRectangle3d_Secondary(data, rc)

        Case GH_Conversion.Both
          If ToRectangle3d_Primary(data, rc) Then Return True
          If ToRectangle3d_Secondary(data, rc) Then Return True

      End Select

      Return False

    End Function

#End Region

#Region " Circle Conversion "

    ''' <summary>
    ''' Attempts to convert input data to a <see cref="Rhino.Geometry.Circle"/> struct.
    ''' </summary>
    ''' <param name="data">Data to convert.</param>
    ''' <param name="rc">Conversion result.</param>
    ''' <param name="conversion_level">Conversion level.</param>
    Public Shared Function ToCircle(data As Object, ByRef rc As Rhino.Geometry.Circle, conversion_level As GH_Conversion) As Boolean

      ' ToLight_Secondary reaches this with Both only after the point, vector and line checks have
      ' failed.
      Select Case conversion_level
        Case GH_Conversion.Primary
          Return ToCircle_Primary(data, rc)

        Case GH_Conversion.Secondary
          Return ToCircle_Secondary(data, rc)

        Case GH_Conversion.Both
          If ToCircle_Primary(data, rc) Then Return True
          If ToCircle_Secondary(data, rc) Then Return True

      End Select

      Return False

    End Function

#End Region

#End Region

  End Class

End Namespace
