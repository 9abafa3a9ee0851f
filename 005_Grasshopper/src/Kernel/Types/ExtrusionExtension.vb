' Recognizes NURBS surfaces, Brep faces and closed Breps whose geometry is a straight extrusion,
' and rebuilds them as Rhino Extrusion objects through extension methods named TryGetExtrusion.
' The surface test compares rows of control points after projecting them along the rail. The face
' test builds on the surface test and re-orients the profile for reversed faces. The Brep test
' pairs planar cap faces and checks all other faces with
' PlanarBrepFace.ProjectionDegeneratesToCurve. Every accepted case ends in the private
' CreateExtrusion, which lays the profile into the path's world XY frame, adds holes and sets
' miter normals, while a second CreateExtrusion builds a flat extrusion from a plane and two
' intervals.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.CompilerServices

Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Types

  Module ExtrusionExtension

    ''' <summary>
    ''' Wraps a Brep face with its plane, which is Plane.Unset when the face is not planar within
    ''' zero tolerance. It lazily caches the face's outer loop projected to that plane, plus that
    ''' loop's area and centroid. Because it is a structure, cached values stay on the instance
    ''' whose getter filled them.
    ''' </summary>
    Friend Structure PlanarBrepFace
      Public ReadOnly Face As BrepFace
      Public ReadOnly Plane As Plane

      Public Sub New(f As BrepFace)
        Face = f
        If Not Face.TryGetPlane(Plane, RhinoMath.ZeroTolerance) Then
          Plane = Plane.Unset
        End If
        ' NaN marks area and centroid as not yet computed; a Point3d with NaN coordinates is not
        ' valid, which the Centroid getter tests.
        _Loop = Nothing
        _Area = Double.NaN
        _Centroid = New Point3d(Double.NaN, Double.NaN, Double.NaN)
      End Sub

      Private _Loop As NurbsCurve
      Public ReadOnly Property [Loop] As NurbsCurve
        Get
          ' Non-planar faces never get a loop, so Centroid and LoopArea stay NaN for them. The
          ' result is Nothing if the projection does not yield a NurbsCurve.
          If Plane.IsValid AndAlso _Loop Is Nothing Then
            _Loop = TryCast(Curve.ProjectToPlane(Face.OuterLoop.To3dCurve()?.ToNurbsCurve(), Plane), NurbsCurve)
          End If
          Return _Loop
        End Get
      End Property

      Private _Centroid As Point3d
      Public ReadOnly Property Centroid As Point3d
        Get
          If Not _Centroid.IsValid AndAlso [Loop] IsNot Nothing Then
            ' One mass property computation fills both caches, so asking for Centroid after
            ' LoopArea, or the reverse, reuses it.
            Using areaProps As AreaMassProperties = AreaMassProperties.Compute([Loop], RhinoMath.ZeroTolerance)
              If areaProps IsNot Nothing Then
                _Area = areaProps.Area
                _Centroid = areaProps.Centroid
              End If
            End Using
          End If
          Return _Centroid
        End Get
      End Property

      Private _Area As Double
      Public ReadOnly Property LoopArea As Double
        Get
          If Double.IsNaN(_Area) AndAlso [Loop] IsNot Nothing Then
            Using areaProps As AreaMassProperties = AreaMassProperties.Compute([Loop], RhinoMath.ZeroTolerance)
              If areaProps IsNot Nothing Then
                _Area = areaProps.Area
                _Centroid = areaProps.Centroid
              End If
            End Using
          End If
          Return _Area
        End Get
      End Property

      ''' <summary>
      ''' Tells whether a side surface collapses onto a curve when projected onto the start cap's
      ''' plane along the line between the cap centroids, as the walls of an extrusion do. It first
      ''' picks the parameter direction whose boundary isocurve is planar and runs, from its start
      ''' to its mid parameter, perpendicular to the cap normal. Then every control point along that
      ''' direction must project onto the first point of its row and carry the same weight.
      ''' </summary>
      Public Shared Function ProjectionDegeneratesToCurve(startFace As PlanarBrepFace, endFace As PlanarBrepFace, surface As Surface) As Boolean

        Dim nurbs As NurbsSurface = TryCast(surface, NurbsSurface)
        If nurbs Is Nothing Then
          nurbs = surface.ToNurbsSurface()
        End If

        Dim udom As Interval = nurbs.Domain(0)
        Dim vdom As Interval = nurbs.Domain(1)
        Dim start As Curve = nurbs.IsoCurve(1, udom.Min)
        Dim [end] As Curve = nurbs.IsoCurve(0, vdom.Min)

        ' -1 means no direction was found; 0 means rows run in u because the isocurve at u min
        ' lies parallel to the cap; 1 means rows run in v.
        Dim direction As Integer = -1
        Dim count As Integer
        Dim projection As Transform
        If start.IsPlanar() Then
          Dim tmp As Vector3d = start.PointAtStart - start.PointAt(vdom.Mid)
          If tmp.IsPerpendicularTo(startFace.Plane.Normal) Then
            direction = 0
            GoTo foundDirection
          End If
        End If
        If [end].IsPlanar() Then
          Dim tmp As Vector3d = [end].PointAtStart - [end].PointAt(udom.Mid)
          If tmp.IsPerpendicularTo(startFace.Plane.Normal) Then
            direction = 1
          End If
        End If

foundDirection:
        If direction < 0 Then
          Return False
        End If

        ' With direction 0, each of the CountV rows is walked through its CountU points; direction
        ' 1 swaps the roles.
        count = If(direction = 0, nurbs.Points.CountU, nurbs.Points.CountV)
        Dim countC As Integer = If(direction = 0, nurbs.Points.CountV, nurbs.Points.CountU)
        projection = Transform.ProjectAlong(startFace.Plane, startFace.Centroid - endFace.Centroid)
        For i As Integer = 0 To countC - 1
          Dim cp0 As ControlPoint = If(direction = 0, nurbs.Points.GetControlPoint(0, i), nurbs.Points.GetControlPoint(i, 0))
          Dim p0 As Point3d = projection * cp0.Location
          For j As Integer = 1 To count - 1
            Dim cp As ControlPoint = If(direction = 0, nurbs.Points.GetControlPoint(j, i), nurbs.Points.GetControlPoint(i, j))
            Dim p As Point3d = projection * cp.Location
            ' The check uses squared distance, so the tolerance applies to the square of the gap.
            If p.DistanceToSquared(p0) > RhinoMath.SqrtEpsilon Then
              Return False
            End If
            If Math.Abs(cp.Weight - cp0.Weight) > RhinoMath.ZeroTolerance Then
              Return False
            End If
          Next
        Next
        Return True
      End Function
    End Structure

#Region "Convenience methods"

    ''' <summary>
    ''' Tests each non-closed parameter direction in turn. The isocurves at both ends of that
    ''' direction act as rails: both must be planar with normals pointing the same way. Every
    ''' control point row must then map back onto its first point when projected onto the first
    ''' rail's plane along the vector between the rails' start points. The first direction that
    ''' passes and yields an extrusion wins.
    ''' </summary>
    <Extension()>
    Public Function TryGetExtrusion(surface As Surface, ByRef extrusion As Extrusion) As Boolean
      extrusion = Nothing

      Dim nurbs As NurbsSurface = TryCast(surface, NurbsSurface)
      If nurbs Is Nothing Then
        nurbs = surface.ToNurbsSurface()
      End If

      Dim plane0 As Plane = Plane.Unset
      Dim plane1 As Plane = Plane.Unset

      For dir As Integer = 0 To 1

        ' index is the other direction, so the isocurves taken at the domain ends of dir vary
        ' along that other parameter.
        Dim index As Integer = If((dir = 0), 1, 0)
        If surface.IsClosed(dir) Then
          Continue For
        End If
        Dim [domain] As Interval = nurbs.Domain(dir)
        Dim rail0 As Curve = nurbs.IsoCurve(index, [domain].Min)
        Dim rail1 As Curve = nurbs.IsoCurve(index, [domain].Max)
        ' IsParallelTo returns 1 only for parallel normals pointing the same way, so antiparallel
        ' rails (-1) are rejected here.
        If Not rail0.TryGetPlane(plane0) OrElse Not rail1.TryGetPlane(plane1) OrElse Not plane0.Normal.IsParallelTo(plane1.Normal, 0.00017453292519943296) = 1 Then
          Continue For
        End If

        Dim profileCount As Integer = If((dir = 0), nurbs.Points.CountU, nurbs.Points.CountV)
        Dim railCount As Integer = If((dir = 0), nurbs.Points.CountV, nurbs.Points.CountU)

        ' Its direction is both the projection direction and the extrusion vector; for example,
        ' rails starting at (0,0,0) and (0,0,5) give an extrusion 5 units up the Z axis.
        Dim railVector As Line = New Line(rail0.PointAtStart, rail1.PointAtStart)
        Dim trans As Transform = Transform.ProjectAlong(plane0, railVector.Direction)

        Dim mapsToOurselves As Boolean = True
        For i As Integer = 0 To railCount - 1
          Dim a As ControlPoint = If((dir = 0), nurbs.Points.GetControlPoint(0, i), nurbs.Points.GetControlPoint(i, 0))
          For j As Integer = 1 To profileCount - 1
            Dim b As ControlPoint = If((dir = 0), nurbs.Points.GetControlPoint(j, i), nurbs.Points.GetControlPoint(i, j))
            ' Projected control point doesn't match our first control point.
            If (trans * b.Location).DistanceToSquared(a.Location) > RhinoMath.SqrtEpsilon OrElse System.Math.Abs(b.Weight - a.Weight) > RhinoMath.ZeroTolerance Then
              mapsToOurselves = False
            End If
            ' This row of points isn't all the same.
            If Not mapsToOurselves Then Exit For
          Next
          ' This surface is not an extrusion.
          If Not mapsToOurselves Then Exit For
        Next

        ' Once we are certain that we have an extrusion, create it from the
        ' first rail.
        If mapsToOurselves Then
          ' Uses rail0 as the profile and builds an open extrusion, since solid is False.
          extrusion = CreateExtrusion(rail0, Array.Empty(Of Curve)(), railVector.To - railVector.From, False)
          If extrusion IsNot Nothing Then
            If dir = 1 Then
              ' Transposing swaps u and v, so the extrusion's parameters follow the surface's when
              ' the rails were found along v.
              extrusion = DirectCast(extrusion.Transpose(True), Extrusion)
            End If
            Return True
          End If
        End If

      Next

      Return False
    End Function

    ''' <summary>
    ''' Reuses the surface test on the face's underlying surface. For a reversed face it rebuilds
    ''' the outer profile from the reversed bottom profile. If any of those steps fails, the method
    ''' returns False while extrusion still holds the unreversed result.
    ''' </summary>
    <Extension()>
    Public Function TryGetExtrusion(face As BrepFace, ByRef extrusion As Extrusion) As Boolean
      Dim trans As Transform = Transform.ZeroTransformation
      If face.UnderlyingSurface().TryGetExtrusion(extrusion) Then
        If face.OrientationIsReversed Then
          ' The inverse of profile transformation 0 brings the reversed copy back into profile
          ' space before SetOuterProfile.
          Dim profile As Curve = extrusion.Profile3d(New ComponentIndex(ComponentIndexType.ExtrusionBottomProfile, 0))
          profile.Reverse()
          ' Remove any transformations that may have been applied to the reversed extrusion such that 
          ' the profile moving along the rail samples the original UV parameterization of the brep face 
          ' after extruding with the flipped profile curve.
          If Not extrusion.GetProfileTransformation(0).TryGetInverse(trans) Then Return False
          If Not profile.Transform(trans) Then Return False
          If Not extrusion.SetOuterProfile(profile, False) Then Return False
        End If
        Return True
      End If
      extrusion = Nothing
      Return False
    End Function

    <Extension()>
    Public Function TryGetExtrusion(brep As Brep, ByRef extrusion As Extrusion) As Boolean
      If brep.IsSurface Then
        ' The cast makes the call resolve to the Surface overload, so the face's orientation is
        ' not consulted.
        Return DirectCast(brep.Faces(0), Surface).TryGetExtrusion(extrusion)
      End If
      extrusion = Nothing
      If brep.Faces.Count < 3 Then Return False
      ' None or Unknown orientation means the Brep is not a closed solid, so no capped extrusion
      ' is possible.
      If brep.SolidOrientation = BrepSolidOrientation.None OrElse brep.SolidOrientation = BrepSolidOrientation.Unknown Then Return False
      ' Beyond three faces, any non-planar face that does not have exactly one loop rules the Brep
      ' out.
      If brep.Faces.Count > 3 AndAlso brep.Faces.Any(Function(face) face.Loops.Count <> 1 AndAlso Not face.IsPlanar(RhinoMath.ZeroTolerance)) Then Return False
      Dim PF As PlanarBrepFace()
      Dim pairs As New List(Of Integer())()
      ' Cache the planar faces of the brep.
      PF = brep.Faces.Select(Function(face) New PlanarBrepFace(face)).Where(Function(face) face.Plane.IsValid).OrderByDescending(Function(face) face.LoopArea).ToArray()
      ' Sorting by descending area lets the inner loop stop at the first earlier face whose area
      ' differs by more than 1e-6. With areas 10, 4, 4, 1, only the two faces of area 4 are ever
      ' compared.
      For i As Integer = PF.Length - 1 To 0 Step -1
        Dim facePlane As Plane = PF(i).Plane
        Dim loop1 As NurbsCurve = PF(i).Loop
        For j As Integer = i - 1 To 0 Step -1
          If Not RhinoMath.EpsilonEquals(PF(i).LoopArea, PF(j).LoopArea, 0.000001) Then Exit For
          Dim faceNormal As Vector3d = facePlane.Normal
          If faceNormal.IsParallelTo(PF(j).Plane.Normal, 0.00017453292519943296) <> 0 Then
            If loop1.Points.Count = PF(j).Loop.Points.Count Then
              ' Each pair holds the lower face index first, making that face the start cap.
              If PF(i).Face.FaceIndex < PF(j).Face.FaceIndex Then
                pairs.Add(New Integer() {i, j})
              Else
                pairs.Add(New Integer() {j, i})
              End If
            End If
          End If
        Next
      Next
      If pairs.Count = 0 Then
        Return False
      End If
      ' Order the planar face candidates such that the start and end face are
      ' found first.
      Dim orderedPairs = pairs.OrderBy(Function(pair) If(PF(pair(1)).Face.FaceIndex = (brep.Faces.Count - 1), 0, If(PF(pair(0)).Face.FaceIndex = 0, 1, Int32.MaxValue)))
      ' OrderBy is stable: pairs whose end cap is the Brep's last face come first (key 0), then
      ' pairs whose start cap is face 0, then the rest in discovery order. Only the first pair
      ' whose other faces pass the side test is used, and its result is returned even if
      ' CreateExtrusion gives Nothing.
      For Each pair As Integer() In orderedPairs
        Dim startFace As PlanarBrepFace = PF(pair(0))
        Dim endFace As PlanarBrepFace = PF(pair(1))

        If brep.Faces.Where(Function(face) face.FaceIndex <> startFace.Face.FaceIndex AndAlso face.FaceIndex <> endFace.Face.FaceIndex).Any(Function(face) Not PlanarBrepFace.ProjectionDegeneratesToCurve(startFace, endFace, face.UnderlyingSurface())) Then
          Continue For
        End If

        ' Holes in the start cap become inner profiles, and the solid flag asks for capped ends.
        Dim OC As Curve = startFace.Face.OuterLoop.To3dCurve()
        Dim IC As IEnumerable(Of Curve) = startFace.Face.Loops.Where(Function(x) x.LoopType = BrepLoopType.Inner).Select(Function(x) x.To3dCurve())
        extrusion = CreateExtrusion(OC, IC, endFace.Centroid - startFace.Centroid, True)
        Return extrusion IsNot Nothing
      Next
      Return False
    End Function

    ''' <summary>
    ''' Builds an extrusion of outer along dir, which also sets its length. The path runs from the
    ''' profile's start point by dir, with the start tangent as the up vector. The outer curve is
    ''' projected onto the path's start plane and moved into world XY. Holes are projected and
    ''' mapped through the inverse start profile transformation, and the miter normals tilt the ends
    ''' toward the original profile plane.
    ''' </summary>
    Private Function CreateExtrusion(outer As Curve, inner As IEnumerable(Of Curve), dir As Vector3d, solid As Boolean) As Extrusion

      If Not outer.IsValid Then
        Return Nothing
      End If

      Dim end0 As Point3d = outer.PointAtStart
      Dim tan0 As Vector3d = outer.TangentAtStart
      Dim profilePlane As Plane
      If outer.IsLinear() Then
        ' A linear profile has no plane of its own, so one is built from its start tangent and
        ' dir. Its Y axis is dir crossed with the tangent, so the plane is invalid when dir is
        ' parallel to the tangent.
        profilePlane = New Plane(end0, tan0, Vector3d.CrossProduct(dir, tan0))
        If Not profilePlane.IsValid Then
          Return Nothing
        End If
      ElseIf Not outer.TryGetPlane(profilePlane) Then
        Return Nothing
      End If

      Dim result As Extrusion = New Extrusion()
      If Not result.SetPathAndUp(end0, end0 + dir, tan0) Then
        Return Nothing
      End If

      ' Project profile curves to the extrusion path sample plane and
      ' transform the plane and profile curves to the World XY plane.
      Dim base_plane As Plane = result.GetPathPlane(0)
      ' Maps the path's start plane onto world XY, where SetOuterProfile expects the profile.
      Dim path_xform As Transform = Transform.PlaneToPlane(base_plane, Plane.WorldXY)

      ' Project outer profile curve to the base path plane.
      outer = Curve.ProjectToPlane(outer, base_plane)
      If outer Is Nothing Then
        Return Nothing
      End If

      ' Transform the planar copy of the outer profile curve to the World XY plane.
      If Not outer.Transform(path_xform) Then
        Return Nothing
      End If
      If Not outer.IsValid Then
        Return Nothing
      End If

      ' Finally, set the outer profile curve.
      If Not result.SetOuterProfile(outer, solid) Then
        Return Nothing
      End If

      ' Get the inverse profile transformations at both ends of the path.
      Dim base_to_wxy_inv As Transform
      If Not result.GetProfileTransformation(0.0).TryGetInverse(base_to_wxy_inv) Then
        Return Nothing
      End If

      Dim top_to_wxy_inv As Transform
      If Not result.GetProfileTransformation(1.0).TryGetInverse(top_to_wxy_inv) Then
        Return Nothing
      End If

      ' Transform inner profile and add to extrusion.
      For Each innerCurve As Curve In inner
        Dim inner_profile As Curve = Curve.ProjectToPlane(innerCurve, base_plane)
        If inner_profile Is Nothing Then
          Return Nothing
        End If
        If Not inner_profile.Transform(base_to_wxy_inv) Then
          Return Nothing
        End If
        If Not inner_profile.IsValid Then
          Return Nothing
        End If
        If Not result.AddInnerProfile(inner_profile) Then
          Return Nothing
        End If
      Next

      ' The profile plane must not be nearly parallel to the extrusion direction.
      Dim factor As Double = profilePlane.Normal * dir
      ' dir is not unit length, so the threshold scales with it: for a dir of length 5, the cosine
      ' between the plane normal and dir must be at least 0.02.
      If Math.Abs(factor) < 0.1 Then
        Return Nothing
      End If

      ' Set the profile plane normals based on the direction of the rail.
      Dim plane_normal As Vector3d
      ' Flipping keeps the miter normal on the same side as dir, so both ends tilt consistently.
      If factor < 0 Then
        plane_normal = -profilePlane.Normal
      Else
        plane_normal = profilePlane.Normal
      End If

      ' The inverse profile transformations express the world normal in each end's profile frame.
      result.MiterPlaneNormalAtStart = (base_to_wxy_inv * plane_normal)
      result.MiterPlaneNormalAtEnd = (top_to_wxy_inv * plane_normal)
      Return result
    End Function

    ''' <summary>
    ''' Builds a flat, open extrusion lying in Plane. A line profile whose y coordinates span u is
    ''' swept along the plane's Y axis over v, with the plane's X axis as the up vector, and
    ''' parameter 1 is reparameterized to v. Returns Nothing for an invalid plane or any failed
    ''' setter.
    ''' </summary>
    Friend Function CreateExtrusion(Plane As Plane, u As Interval, v As Interval) As Extrusion
      If Not Plane.IsValid Then
        Return Nothing
      End If

      Dim segment As New Line(New Point3d(0.0, u.T0, 0.0), New Point3d(0.0, u.T1, 0.0))
      ' Setting the profile's domain to u makes the extrusion's profile parameter match the
      ' requested interval.
      Using profile As New LineCurve(segment) With {.Domain = u}
        Dim trg As New Extrusion()
        If Not trg.SetPathAndUp(Plane.Origin + Plane.YAxis * v.T0, Plane.Origin + Plane.YAxis * v.T1, Plane.XAxis) Then Return Nothing
        If Not trg.SetOuterProfile(profile, False) Then Return Nothing
        If Not trg.SetDomain(1, v) Then Return Nothing

        Return trg
      End Using
    End Function

#End Region

  End Module

End Namespace
