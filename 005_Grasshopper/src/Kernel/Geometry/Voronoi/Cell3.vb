Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Geometry.Voronoi
Public Class Cell3

#Region " Members "
  Private m_facets As New List(Of Cell3Facet)()
  Private m_center As Point3d
  Private m_tolerance As Double
#End Region

#Region "Constructors"

  ''' <summary> Construct the initial Cell which bounds the voronoi diagram. </summary>
  ''' <param name="center"></param>
  ''' <param name="box"></param>
  Public Sub New(center As Point3d, box As Box)

    ' The volume test also rejects flat boxes.
    If Not box.IsValid OrElse box.Volume = 0 Then
      Throw New InvalidOperationException("Cell box must have a positive volume")
    End If

    m_center = center
    Dim corners As Point3d() = box.GetCorners()
    Me.Tolerance = RhinoMath.UnsetValue


    If corners IsNot Nothing AndAlso corners.Length >= 8 Then

      ' Each face is a closed loop of four corners with the first corner repeated.
      Dim pts_0 As Point3d() = {corners(3), corners(2), corners(1), corners(0), corners(3)}
      Dim pts_1 As Point3d() = {corners(0), corners(1), corners(5), corners(4), corners(0)}
      Dim pts_2 As Point3d() = {corners(1), corners(2), corners(6), corners(5), corners(1)}
      Dim pts_3 As Point3d() = {corners(2), corners(3), corners(7), corners(6), corners(2)}
      Dim pts_4 As Point3d() = {corners(3), corners(0), corners(4), corners(7), corners(3)}
      Dim pts_5 As Point3d() = {corners(4), corners(5), corners(6), corners(7), corners(4)}

      m_facets.Add(New Cell3Facet(pts_0))
      m_facets.Add(New Cell3Facet(pts_1))
      m_facets.Add(New Cell3Facet(pts_2))
      m_facets.Add(New Cell3Facet(pts_3))
      m_facets.Add(New Cell3Facet(pts_4))
      m_facets.Add(New Cell3Facet(pts_5))

      For Each f As Cell3Facet In m_facets
        ' Original marks the bounding faces. Sliced facets inherit it and caps are built without
        ' it, which is what BoundaryCount counts.
        f.Original = True
      Next

      ' Corners 0 and 6 span the box diagonal. For example, a 10-unit diagonal gives a tolerance
      ' of 1e-6.
      Me.Tolerance = 0.0000001 * corners(0).DistanceTo(corners(6))

    End If

  End Sub

  ''' <summary> Duplicating the cell. </summary>
  ''' <param name="other"></param>
  Public Sub New(other As Cell3)
    m_center = other.m_center
    m_tolerance = other.m_tolerance

    For Each dupFacet As Cell3Facet In other.m_facets
      ' Each facet is a new Cell3Facet built from the source, not a shared instance.
      Me.m_facets.Add(New Cell3Facet(dupFacet))
    Next
  End Sub

#End Region

#Region "Properties"

  Public ReadOnly Property Facets As List(Of Cell3Facet)
    Get
      ' This returns the live list, so changes made by callers alter the cell.
      Return m_facets
    End Get
  End Property

  Public ReadOnly Property BoundaryCount As Integer
    Get
      Dim c As Integer = 0
      For i As Integer = 0 To m_facets.Count - 1
        If m_facets(i).Original Then
          c += 1
        End If
      Next
      Return c
    End Get
  End Property

  Public ReadOnly Property Center As Point3d
    Get
      Return m_center
    End Get
  End Property

  Public Property Tolerance As Double
    Get
      Return m_tolerance
    End Get
    Set
      ' The absolute value is stored, so a negative setting becomes positive.
      m_tolerance = Math.Abs(value)
    End Set
  End Property

  Public ReadOnly Property AngleTolerance As Double
    Get
      ' This is 0.01 degrees in radians, used by the parallel tests in GrowPolyline.
      Return RhinoMath.ToRadians(0.01)
    End Get
  End Property

#End Region

#Region "Static Methods"

  Public Shared Function MidPlane(A As Point3d, B As Point3d) As Rhino.Geometry.Plane
    If A = B Then
      ' Equal points give no normal, so Plane.Unset is returned.
      Return Rhino.Geometry.Plane.Unset
    End If

    Dim midPt As Point3d = 0.5 * (A + B)
    Dim normal As Vector3d = B - A
    Return New Rhino.Geometry.Plane(midPt, normal)
  End Function

#End Region

#Region "Methods"

  Public Sub Slice(pt As Point3d)
    If pt = Me.m_center Then
      Return
    End If

    ' MidPlane(pt, centre) points the normal from pt toward the centre, so positive distances lie
    ' on the centre's side, and every slice keeps that side.
    Dim mid_plane As Rhino.Geometry.Plane = MidPlane(pt, Me.m_center)
    Slice(mid_plane)
  End Sub

  Public Sub Slice(pt As IEnumerable(Of Point3d))
    Slice(pt.ToArray())
  End Sub

  Public Sub Slice(pt As Point3d())
    'Make mid-planes
    Dim dim_dist_sort(pt.Length - 1) As Double
    Dim mid_plane_arr(pt.Length - 1) As Rhino.Geometry.Plane

    Dim count As Integer = -1
    For i As Integer = 0 To pt.Length - 1
      Dim dist As Double = Me.m_center.DistanceTo(pt(i))
      If dist < 1.0E-32 Then
        Continue For
      End If

      count += 1
      dim_dist_sort(count) = dist
      mid_plane_arr(count) = MidPlane(pt(i), Me.m_center)
    Next

    If count < pt.Length - 1 Then
      Array.Resize(dim_dist_sort, count + 1)
      Array.Resize(mid_plane_arr, count + 1)
    End If

    ' Cuts are applied nearest first. Points within 1e-32 of the centre were skipped, and if all
    ' were, both arrays are empty and nothing is cut.
    Array.Sort(dim_dist_sort, mid_plane_arr)
    For i As Integer = 0 To mid_plane_arr.Length - 1
      Slice(mid_plane_arr(i))
    Next
  End Sub

  Public Sub Slice(section As Rhino.Geometry.Plane)
    Dim pos As Boolean = True
    Dim neg As Boolean = True

    For Each facet As Cell3Facet In m_facets
      Dim dist As Double = section.DistanceTo(facet.MidPoint)

      ' A facet whose midpoint is within its radius of the plane may straddle it, so neither
      ' shortcut applies.
      If Math.Abs(dist) <= facet.Radius Then
        pos = False
        neg = False
        Exit For
      End If

      If dist < 0 Then
        pos = False
        If neg Then
          Continue For
        Else
          Exit For
        End If
      End If

      If dist > 0 Then
        neg = False
        If pos Then
          Continue For
        Else
          Exit For
        End If
      End If

    Next

    ' An empty cell leaves both flags True and returns here unchanged.
    If pos Then
      'Divider plane is behind this point.
      'Therefore, no slicing.
      Return
    End If

    If neg Then
      'Divider plane passes above this point.
      'Therefore, destruct this cell.
      m_facets.Clear()
      Return
    End If

    ' Slice the cell regularly. Make sure to cap the cut corners.
    Dim lines As New List(Of Line)()
    ' Walk backwards so RemoveAt does not shift facets not yet visited.
    For i As Integer = m_facets.Count - 1 To 0 Step -1
      Dim sliced As Cell3Facet = SliceFacet(m_facets(i), section, lines)
      ' A closed loop needs three distinct points plus the repeated first point. Anything shorter
      ' is degenerate.
      If sliced Is Nothing OrElse sliced.Count < 4 Then
        m_facets.RemoveAt(i)
        Continue For
      End If

      m_facets(i) = sliced
    Next

    'Build a closed polyline together from the line segments
    If lines.Count > 2 Then

      ' At least three cap edges are needed to enclose an area. Segments that never connect to the
      ' chain are left out of the cap.
      Dim seg As New Cell3Facet()
      seg.Original = False

      seg.Add(lines(0).From)
      seg.Add(lines(0).[To])
      lines.RemoveAt(0)

      'cap
      Do
      Loop While GrowPolyline(seg, lines) AndAlso Not lines.Count = 0
      If Not seg.IsClosed Then
        seg.Add(seg(0))
      End If

      m_facets.Add(seg)
    End If

    Return
  End Sub

  Private Function SliceFacet(facet As Cell3Facet, section As Rhino.Geometry.Plane, lines As List(Of Line)) As Cell3Facet

    Dim dist As Double = section.DistanceTo(facet.MidPoint)

    If dist < 0 Then
      'Facet lies entirely behind the cut plane.
      'In this case, simply remove the facet (return no facet).

      If -dist > facet.Radius + 2 * Tolerance Then
        Return Nothing
      End If
    ElseIf dist > 0 AndAlso dist > facet.Radius + 2 * Tolerance Then
      Return facet
    End If

    Dim tempDist As Double() = New Double(facet.Count - 1) {}

    Dim negative As Boolean = True
    Dim positive As Boolean = True

    For j As Integer = 0 To facet.Count - 2
      'fix small numbers
      tempDist(j) = section.DistanceTo(facet(j))
      ' Vertices within Tolerance of the plane count as on it and become cap points directly.
      If Math.Abs(tempDist(j)) <= Tolerance Then
        tempDist(j) = 0
      End If

      If tempDist(j) > 0 Then
        negative = False
      ElseIf tempDist(j) < 0 Then
        positive = False
      End If
    Next
    ' The last vertex repeats the first, so its distance is copied rather than measured.
    tempDist(facet.Count - 1) = tempDist(0)

    ' negative stays True only when no vertex lies above the plane, so a facet fully on or behind
    ' it is dropped, including one lying in the plane.
    If negative Then
      Return Nothing
    End If

    ' No vertex lies below the plane, so the facet is kept whole and adds no cap edge.
    If positive Then
      Return facet
    End If

    'Actual slicing time:
    'Resulting cape is used to cap the cell
    Dim cape As New List(Of Point3d)(2)
    Dim newFacet As New Cell3Facet()
    newFacet.Original = facet.Original

    For i As Integer = 0 To facet.Count - 2
      If tempDist(i) = 0 Then
        cape.Add(facet(i))
        newFacet.Add(facet(i))
      ElseIf tempDist(i) > 0 Then
        newFacet.Add(facet(i))
        If tempDist(i + 1) < 0 Then
          ' This is the fraction along the edge where the distance reaches zero. For example,
          ' distances 1 and -3 give t = 0.25. The point is then projected onto the plane.
          Dim t As Double = tempDist(i) / (tempDist(i) + Math.Abs(tempDist(i + 1)))
          Dim pt_Cape As Point3d = facet(i) + t * (facet(i + 1) - facet(i))
          pt_Cape = section.ClosestPoint(pt_Cape)

          newFacet.Add(pt_Cape)
          cape.Add(pt_Cape)
        End If
      Else
        If tempDist(i + 1) > 0 Then
          Dim s As Double = Math.Abs(tempDist(i)) / (Math.Abs(tempDist(i)) + tempDist(i + 1))
          Dim pt_Cape As Point3d = facet(i) + s * (facet(i + 1) - facet(i))
          pt_Cape = section.ClosestPoint(pt_Cape)

          newFacet.Add(pt_Cape)
          cape.Add(pt_Cape)
        End If
      End If
    Next

    ' Consecutive cape points become cap edges, so a single crossing yields none.
    If cape.Count >= 2 Then
      For i As Integer = 0 To cape.Count - 2
        lines.Add(New Line(cape(i), cape(i + 1)))
      Next
    End If

    ' Fewer than three points cannot form a facet.
    If newFacet.Count <= 2 Then
      Return Nothing
    End If

    If Not newFacet.IsClosed Then
      newFacet.Add(newFacet(0))
    End If

    Return newFacet
  End Function

  Private Function GrowPolyline(base As Polyline, segments As List(Of Line)) As Boolean

    Dim last As Integer = base.Count - 1
    Dim p0 As Point3d = base(0)
    Dim p1 As Point3d = base(last)
    Dim v0 As Vector3d = base(0) - base(1)
    Dim v1 As Vector3d = base(last) - base(last - 1)

    For i As Integer = 0 To segments.Count - 1
      Dim segment As Line = segments(i)

      ' IsParallelTo gives 1, -1 or 0. The >= 0 and <= 0 tests reject a segment that would double
      ' back along the end edge it touches. Only one segment is attached per call.
      If segment.From.DistanceTo(p0) < Me.Tolerance AndAlso v0.IsParallelTo(segment.Direction, Me.AngleTolerance) >= 0 Then
        '     This line segment's 'From' point coincides with base's start point.
        '     Therefore, remove this line segment and insert the 'To' point
        '     at the beginning of the polyline.

        segments.RemoveAt(i)
        base.Insert(0, segment.[To])
        Return True
      ElseIf segment.From.DistanceTo(p1) < Me.Tolerance AndAlso v1.IsParallelTo(segment.Direction, Me.AngleTolerance) >= 0 Then
        '     This line segment's 'From' point coincides with base's end point.
        '     Therefore, remove this line segment and add the 'To' point
        '     to the end of the polyline.

        segments.RemoveAt(i)
        base.Add(segment.[To])
        Return True
      ElseIf segment.[To].DistanceTo(p0) < Me.Tolerance AndAlso v0.IsParallelTo(segment.Direction, Me.AngleTolerance) <= 0 Then
        '     This line segment's 'To' point coincides with the base's start point.
        '     Therefore, remove this line segment and insert the 'From' point
        '     at the beginning of the polyline.

        segments.RemoveAt(i)
        base.Insert(0, segment.From)
        Return True
      ElseIf segment.[To].DistanceTo(p1) < Me.Tolerance AndAlso v1.IsParallelTo(segment.Direction, Me.AngleTolerance) <= 0 Then
        '     This line segment's 'To' point coincides with base's end point.
        '     Therefore, remove this line segment and add the 'From' point
        '     to the end of the polyline.

        segments.RemoveAt(i)
        base.Add(segment.From)
        Return True
      End If
    Next

    Return False
  End Function

  ''' <summary> Brep is always a closed surface polysurface. The Center of Mass 
  ''' in the Amount Properties is always inside! When a simple solid is constructed 
  ''' the bounding cell is a 8 vertex solid.
  ''' </summary>
  ''' <returns> Boundary represent or null on failure. </returns>
  Public Function ToBrep() As Brep
    If m_facets.Count = 0 Then
      Return Nothing
    End If
    ' This method tries to produce a beautiful brep,
    ' but it will not guarantee a result!
    Dim doc As RhinoDoc = Instances.ActiveRhinoDoc
    Dim tol As Double = 0.01 'default
    If doc IsNot Nothing Then
      tol = doc.ModelAbsoluteTolerance
    End If

    Dim breps As New List(Of Brep)()
    For Each f As Cell3Facet In m_facets
      Dim planarError As Double = 0.0
      ' The floor of 1e-10 keeps the cleanup distance nonzero for very small cells.
      f.CleanUp(Math.Max(Tolerance * 0.1, 1.0E-10), planarError)

      ' change model absolute tolerance to be sure
      ' that polyline curve is realy planar
      Dim bChangeTolerance As Boolean = False
      ' The document tolerance is lowered to half the facet's planar error only while the planar
      ' brep is made, then restored.
      If tol > 0.5 * planarError AndAlso doc IsNot Nothing Then
        bChangeTolerance = True
        doc.ModelAbsoluteTolerance = 0.5 * planarError
      End If

      Dim pc As New PolylineCurve(f)

      Dim outbreps() As Brep = Brep.CreatePlanarBreps(pc, Tolerance * 0.1)
      pc.Dispose()

      If bChangeTolerance Then
        doc.ModelAbsoluteTolerance = tol
      End If

      ' Facets that yield no brep, or several, are skipped, so the joined result can be open.
      If outbreps IsNot Nothing AndAlso outbreps.Length = 1 Then
        breps.Add(outbreps(0))
      End If
    Next
    Dim joinedBreps() As Brep = Brep.JoinBreps(breps, 5.0 * m_tolerance)
    For Each b As Brep In breps
      b.Dispose()
    Next
    breps.Clear()

    If joinedBreps Is Nothing Then
      Return Nothing
    End If
    If joinedBreps.Length = 0 Then
      Return Nothing
    End If
    ' Only the first joined piece is returned.
    Return joinedBreps(0)
  End Function

#End Region

End Class
End Namespace
