' Classifies curve segments as line, arc or NURBS pieces, offsets them sideways in the XY plane,
' and joins the offset pieces with a chosen corner shape. GH_Segment classifies one curve on
' construction. It offsets lines and arcs exactly, while splines are offset by sampling points,
' interpolating each kink-free run and discarding self-crossing pieces that no longer run along
' the source. GH_SegmentCurve holds the segments of one curve in order; Offset offsets each one,
' bridges gaps between consecutive offsets (and across the seam when the chain is closed) with
' corner curves, and appends everything into a PolyCurve. ShatterCurve splits a curve at given
' parameters or at its self-intersections.
Namespace Grasshopper.Kernel.Geometry
  Friend Class GH_Segment
    ''' <summary>
    ''' m_type says which one of m_line, m_arc or m_spline holds the geometry; the other two keep
    ''' their defaults.
    ''' </summary>
    Friend m_type As GH_SegmentType = GH_SegmentType.None
    Friend m_arc As Rhino.Geometry.Arc
    Friend m_line As Rhino.Geometry.Line
    Friend m_spline As Rhino.Geometry.NurbsCurve

    Friend Sub New(ByVal segment As Rhino.Geometry.Curve)
      If segment Is Nothing Then Throw New ArgumentNullException("segment")

      ' Tests run in order, each with a 1e-6 tolerance. A linear curve becomes a Line between its
      ' end points, an arc is stored via TryGetArc filling m_arc, and anything else is kept as a
      ' NURBS curve.
      If segment.IsLinear(0.000001) Then
        m_type = GH_SegmentType.Line
        m_line = New Rhino.Geometry.Line(segment.PointAtStart, segment.PointAtEnd)
      ElseIf segment.TryGetArc(m_arc, 0.000001) Then
        m_type = GH_SegmentType.Arc
      Else
        m_type = GH_SegmentType.Spline
        m_spline = segment.ToNurbsCurve
      End If
    End Sub

    ''' <summary>
    ''' Returns points on the offset: the two end samples for lines and arcs, and a dense sampling
    ''' per knot span for splines.
    ''' </summary>
    Friend Function OffsetSamples(ByVal distance As Double) As Rhino.Collections.Point3dList
      Dim rc As New Rhino.Collections.Point3dList()
      Select Case m_type
        Case GH_SegmentType.Line
          rc.Add(OffsetSample(m_line.From, m_line.UnitTangent, distance))
          rc.Add(OffsetSample(m_line.To, m_line.UnitTangent, distance))
        Case GH_SegmentType.Arc
          rc.Add(OffsetSample(m_arc.StartPoint, m_arc.TangentAt(m_arc.StartAngle), distance))
          rc.Add(OffsetSample(m_arc.EndPoint, m_arc.TangentAt(m_arc.EndAngle), distance))
        Case GH_SegmentType.Spline
          Dim t0 As Double = m_spline.Domain.Min
          Dim t1 As Double = m_spline.Domain.Max
          ' Each non-empty knot span inside the domain gets Degree*8 evenly spaced samples,
          ' including the span's start but not its end. For example, a cubic with spans [0,1] and
          ' [1,2] yields 24 + 24 samples. The domain end is added once after the loop.
          For i As Integer = 0 To m_spline.Knots.Count - 2
            Dim k0 As Double = m_spline.Knots.Item(i)
            Dim k1 As Double = m_spline.Knots.Item(i + 1)
            If k0 <> k1 Then
              If k0 >= t0 AndAlso k1 <= t1 Then
                Dim division_count As Integer = m_spline.Degree * 8
                For j As Integer = 0 To division_count - 1
                  Dim t As Double = CDbl(j) / CDbl(division_count)
                  t = k0 + t * (k1 - k0)
                  rc.Add(OffsetSample(distance, t))
                Next
              End If
            End If
          Next
          rc.Add(OffsetSample(distance, m_spline.Domain.Max))
      End Select
      Return rc
    End Function

    Private Function OffsetSample(ByVal distance As Double, ByVal t As Double) As Rhino.Geometry.Point3d
      Return OffsetSample(m_spline.PointAt(t), m_spline.TangentAt(t), distance)
    End Function

    ''' <summary>
    ''' Rotates the tangent by -90 degrees in XY, mapping (x,y) to (y,-x), and moves pt along the
    ''' result. For tangent (1,0) and distance 2 the point moves by (0,-2), so a positive distance
    ''' goes to the right of the direction of travel. The tangent's Z is dropped, and the shift
    ''' equals distance only for a unit tangent.
    ''' </summary>
    Private Function OffsetSample(ByVal pt As Rhino.Geometry.Point3d, ByVal tan As Rhino.Geometry.Vector3d, ByVal distance As Double) As Rhino.Geometry.Point3d
      tan = New Rhino.Geometry.Vector3d(tan.Y, -tan.X, 0)
      Return pt + distance * tan
    End Function

    Friend Function OffsetCurve(ByVal distance As Double) As Rhino.Geometry.Curve
      Select Case m_type
        Case GH_SegmentType.Line
          Dim p0 As Rhino.Geometry.Point3d = OffsetSample(m_line.From, m_line.UnitTangent, distance)
          Dim p1 As Rhino.Geometry.Point3d = OffsetSample(m_line.To, m_line.UnitTangent, distance)
          Return New Rhino.Geometry.LineCurve(p0, p1)
        Case GH_SegmentType.Arc
          ' The offset arc passes through both offset end points and keeps the source start
          ' tangent. Offsetting perpendicular to the tangent keeps its direction, so this is the
          ' concentric arc.
          Dim p0 As Rhino.Geometry.Point3d = OffsetSample(m_arc.StartPoint, m_arc.TangentAt(m_arc.StartAngle), distance)
          Dim p1 As Rhino.Geometry.Point3d = OffsetSample(m_arc.EndPoint, m_arc.TangentAt(m_arc.EndAngle), distance)
          Dim arc As New Rhino.Geometry.Arc(p0, m_arc.TangentAt(m_arc.StartAngle), p1)
          Return New Rhino.Geometry.ArcCurve(arc)
        Case GH_SegmentType.Spline
          ' Spline offset: sample the offset, interpolate each kink-free run, split the result
          ' where it crosses itself, and keep only pieces that run along the source.
          Dim pts As Rhino.Collections.Point3dList = OffsetSamples(distance)
          If pts Is Nothing Then Return Nothing
          If pts.Count < 2 Then Return Nothing

          Dim crv0 As Rhino.Geometry.Curve = InterpolateKinkyPoints(pts, m_spline.TangentAtStart, m_spline.TangentAtEnd)
          Dim segments As List(Of Rhino.Geometry.Curve) = GH_SegmentCurve.ShatterCurve(crv0)
          If segments.Count = 0 Then Return crv0
          If segments.Count = 1 Then Return crv0

          ' Iterates backwards so RemoveAt does not shift indices still to be visited.
          For i As Integer = segments.Count - 1 To 0 Step -1
            If Not IsCurveParallel(segments(i), m_spline) Then segments.RemoveAt(i)
          Next

          Return Rhino.Geometry.Curve.JoinCurves(segments, Grasshopper.Utility.DocumentTolerance())(0)
      End Select

      Return Nothing
    End Function

    ''' <summary>
    ''' Compares tangents at 20%, 40%, 60% and 80% of c0's domain with c1's tangent at the closest
    ''' point. IsParallelTo must return 1, meaning the same direction within 5 degrees, so reversed
    ''' pieces fail as well.
    ''' </summary>
    Private Function IsCurveParallel(ByVal c0 As Rhino.Geometry.Curve, ByVal c1 As Rhino.Geometry.Curve) As Boolean
      For i As Integer = 1 To 4
        Dim t As Double = c0.Domain.ParameterAt(CDbl(i) / 5.0)
        Dim pt As Rhino.Geometry.Point3d = c0.PointAt(t)
        Dim v0 As Rhino.Geometry.Vector3d = c0.TangentAt(t)

        Dim t1 As Double
        c1.ClosestPoint(pt, t1)
        Dim v1 As Rhino.Geometry.Vector3d = c1.TangentAt(t1)

        If v0.IsParallelTo(v1, Rhino.RhinoMath.ToRadians(5.0)) <> 1 Then
          Return False
        End If
      Next
      Return True
    End Function

    ''' <summary>
    ''' Splits the samples into runs whose successive chord directions turn by less than 45 degrees.
    ''' Each run is interpolated as a degree-3 curve with uniform knots, and the pieces are appended
    ''' to a PolyCurve. pts holds the current run. v0 is the last chord direction and stays Unset
    ''' until the run has two points.
    ''' </summary>
    Private Function InterpolateKinkyPoints(ByVal samples As Rhino.Collections.Point3dList, ByVal t0 As Rhino.Geometry.Vector3d, ByVal t1 As Rhino.Geometry.Vector3d) As Rhino.Geometry.Curve
      Dim rc As New Rhino.Geometry.PolyCurve()
      Dim pts As Rhino.Collections.Point3dList = Nothing
      Dim v0 As Rhino.Geometry.Vector3d = Rhino.Geometry.Vector3d.Unset

      For i As Integer = 0 To samples.Count - 1
        If pts Is Nothing Then

          pts = New Rhino.Collections.Point3dList()
          pts.Add(samples.Item(i))
          v0 = Rhino.Geometry.Vector3d.Unset

        ElseIf Not v0.IsValid Then

          pts.Add(samples.Item(i))
          v0 = samples.Item(i) - samples.Item(i - 1)
          v0.Unitize()

        Else

          Dim v1 As Rhino.Geometry.Vector3d = samples.Item(i) - samples.Item(i - 1)
          If v1.IsParallelTo(v0, Rhino.RhinoMath.ToRadians(45.0)) = 1 Then

            v0 = v1
            pts.Add(samples.Item(i))

          Else
            Dim start As Rhino.Geometry.Vector3d = Rhino.Geometry.Vector3d.Unset
            ' i - pts.Count is 0 only for the first run, which began at sample 0, so only that run
            ' gets the start tangent t0.
            If i - pts.Count = 0 Then
              start = t0
            End If
            Dim c0 As Rhino.Geometry.Curve = Rhino.Geometry.Curve.CreateInterpolatedCurve(pts, 3, Rhino.Geometry.CurveKnotStyle.Uniform, start, Rhino.Geometry.Vector3d.Unset)
            If c0 IsNot Nothing Then
              rc.Append(c0)
            End If
            v0 = Rhino.Geometry.Vector3d.Unset
            pts = Nothing
            ' Next then advances to i-1, so the new run starts at the last point of the run just
            ' closed and consecutive pieces share an end point. Example: with a kink between
            ' samples 3 and 4, the first run is 0..3 and the next one starts at 3.
            i = i - 2
          End If
        End If
      Next

      ' The final run gets the end tangent t1. A single leftover point produces no curve.
      If pts IsNot Nothing AndAlso pts.Count > 1 Then
        Dim c0 As Rhino.Geometry.Curve = Rhino.Geometry.Curve.CreateInterpolatedCurve(pts, 3, Rhino.Geometry.CurveKnotStyle.Uniform, Rhino.Geometry.Vector3d.Unset, t1)
        If c0 IsNot Nothing Then
          rc.Append(c0)
        End If
      End If

      Return rc
    End Function

    Friend ReadOnly Property PointAtStart() As Rhino.Geometry.Point3d
      Get
        ' A segment of type None yields Unset, here and in the other three properties.
        Select Case m_type
          Case GH_SegmentType.Line
            Return m_line.From
          Case GH_SegmentType.Arc
            Return m_arc.StartPoint
          Case GH_SegmentType.Spline
            Return m_spline.PointAtStart
          Case Else
            Return Rhino.Geometry.Point3d.Unset
        End Select
      End Get
    End Property

    Friend ReadOnly Property PointAtEnd() As Rhino.Geometry.Point3d
      Get
        Select Case m_type
          Case GH_SegmentType.Line
            Return m_line.To
          Case GH_SegmentType.Arc
            Return m_arc.EndPoint
          Case GH_SegmentType.Spline
            Return m_spline.PointAtEnd
          Case Else
            Return Rhino.Geometry.Point3d.Unset
        End Select
      End Get
    End Property

    Friend ReadOnly Property TangentAtStart() As Rhino.Geometry.Vector3d
      Get
        Select Case m_type
          Case GH_SegmentType.Line
            Return m_line.UnitTangent
          Case GH_SegmentType.Arc
            Return m_arc.TangentAt(m_arc.StartAngle)
          Case GH_SegmentType.Spline
            Return m_spline.TangentAtStart
          Case Else
            Return Rhino.Geometry.Vector3d.Unset
        End Select
      End Get
    End Property

    Friend ReadOnly Property TangentAtEnd() As Rhino.Geometry.Vector3d
      Get
        Select Case m_type
          Case GH_SegmentType.Line
            ' A line has the same tangent at both ends.
            Return m_line.UnitTangent
          Case GH_SegmentType.Arc
            Return m_arc.TangentAt(m_arc.EndAngle)
          Case GH_SegmentType.Spline
            Return m_spline.TangentAtEnd
          Case Else
            Return Rhino.Geometry.Vector3d.Unset
        End Select
      End Get
    End Property
  End Class

  Friend Class GH_SegmentCurve
    Inherits List(Of GH_Segment)

    Friend ReadOnly Property IsClosed() As Boolean
      Get
        If Me.Count = 0 Then Return False
        ' The chain is closed when the first start and the last end are within 1e-9; an empty
        ' chain counts as open.
        Return Me.Item(0).PointAtStart.DistanceTo(Me.Item(Me.Count - 1).PointAtEnd) < 0.000000001
      End Get
    End Property

    Friend Function ToPolyCurve() As Rhino.Geometry.PolyCurve
      Dim rc As New Rhino.Geometry.PolyCurve
      For i As Integer = 0 To Me.Count - 1
        Select Case Me.Item(i).m_type
          ' None segments contribute nothing.
          Case GH_SegmentType.None
          Case GH_SegmentType.Line
            rc.Append(Me.Item(i).m_line)
          Case GH_SegmentType.Arc
            rc.Append(Me.Item(i).m_arc)
          Case GH_SegmentType.Spline
            rc.Append(Me.Item(i).m_spline)
        End Select
      Next
      Return rc
    End Function

    Friend Function OffsetSamples(ByVal distance As Double) As List(Of Rhino.Collections.Point3dList)
      Dim rc As New List(Of Rhino.Collections.Point3dList)()
      For Each s As GH_Segment In Me
        rc.Add(s.OffsetSamples(distance))
      Next
      Return rc
    End Function

    Friend Function Offset(ByVal distance As Double, ByVal corner As GH_CurveOffsetCorner) As Rhino.Geometry.Curve
      ' Segments whose offset is Nothing are left out before corners are computed, so corners
      ' bridge between the remaining neighbours.
      Dim curves As List(Of Rhino.Geometry.Curve) = GetOffsetSegments(distance)
      curves = InsertCorners(curves, corner)
      Return JoinSegments(curves)
    End Function

    Private Function GetOffsetSegments(ByVal distance As Double) As List(Of Rhino.Geometry.Curve)
      Dim rc As New List(Of Rhino.Geometry.Curve)(Me.Count)
      For Each s As GH_Segment In Me
        Dim crv As Rhino.Geometry.Curve = s.OffsetCurve(distance)
        If crv IsNot Nothing Then
          rc.Add(crv)
        End If
      Next
      Return rc
    End Function

    ''' <summary>
    ''' Output order is: offset 0, corner, offset 1, and so on up to the last offset. For a closed
    ''' chain a seam corner follows last, tagged with the user string gh_co = corner.
    ''' </summary>
    Private Function InsertCorners(ByVal curves As List(Of Rhino.Geometry.Curve), ByVal corner As GH_CurveOffsetCorner) As List(Of Rhino.Geometry.Curve)
      Dim rc As New List(Of Rhino.Geometry.Curve)()
      For i As Integer = 0 To curves.Count - 2
        Dim c0 As Rhino.Geometry.Curve = curves(i)
        Dim c1 As Rhino.Geometry.Curve = curves(i + 1)
        Dim c2 As Rhino.Geometry.Curve = ComputeCorner(c0, c1, corner)
        rc.Add(c0)
        If c2 IsNot Nothing Then
          rc.Add(c2)
        End If
      Next
      rc.Add(curves(curves.Count - 1))

      If IsClosed Then
        Dim c As Rhino.Geometry.Curve = ComputeCorner(curves(curves.Count - 1), curves(0), corner)
        If c IsNot Nothing Then
          c.SetUserString("gh_co", "corner")
          rc.Add(c)
        End If
      End If

      Return rc
    End Function

    Private Function ComputeCorner(ByVal c0 As Rhino.Geometry.Curve, ByVal c1 As Rhino.Geometry.Curve, ByVal corner As GH_CurveOffsetCorner) As Rhino.Geometry.Curve
      Dim p0 As Rhino.Geometry.Point3d = c0.PointAtEnd
      Dim p1 As Rhino.Geometry.Point3d = c1.PointAtStart
      ' Returns Nothing when the two offsets already meet (gap under 1e-9), so no corner is
      ' inserted.
      If p0.DistanceTo(p1) < 0.000000001 Then Return Nothing

      Select Case corner
        Case GH_CurveOffsetCorner.Chamfer
          Return New Rhino.Geometry.LineCurve(c0.PointAtEnd, c1.PointAtStart)

        Case GH_CurveOffsetCorner.Sharp
          ' Extends c0 forward and c1 backward along their end tangents as infinite lines, and
          ' routes the corner through the midpoint of their closest points. Parallel tangents give
          ' no intersection and fall back to a straight line.
          Dim v0 As Rhino.Geometry.Vector3d = c0.TangentAtEnd
          Dim v1 As Rhino.Geometry.Vector3d = c1.TangentAtStart
          Dim line0 As New Rhino.Geometry.Line(p0, v0)
          Dim line1 As New Rhino.Geometry.Line(p1, -v1)
          Dim ti As Double
          Dim tj As Double
          If Rhino.Geometry.Intersect.Intersection.LineLine(line0, line1, ti, tj, 0, False) Then
            Return New Rhino.Geometry.PolylineCurve(New Rhino.Geometry.Point3d() {p0, 0.5 * (line0.PointAt(ti) + line1.PointAt(tj)), p1})
          End If
          Return New Rhino.Geometry.LineCurve(c0.PointAtEnd, c1.PointAtStart)

        Case GH_CurveOffsetCorner.Fillet
          ' Builds two arcs from p0 to p1, one tangent to c0's end direction and one to its
          ' reverse. The tangent-continuous arc is used only when it is not longer than the other;
          ' otherwise a straight line joins the ends.
          Dim v0 As Rhino.Geometry.Vector3d = c0.TangentAtEnd
          Dim arc0 As New Rhino.Geometry.Arc(p0, v0, p1)
          Dim arc1 As New Rhino.Geometry.Arc(p0, -v0, p1)
          If arc0.Length <= arc1.Length Then
            Return New Rhino.Geometry.ArcCurve(arc0)
          Else
            Return New Rhino.Geometry.LineCurve(c0.PointAtEnd, c1.PointAtStart)
          End If
      End Select

      ' Corner styles not handled above get a straight line.
      Return New Rhino.Geometry.LineCurve(c0.PointAtEnd, c1.PointAtStart)
    End Function

    Private Function JoinSegments(ByVal segments As List(Of Rhino.Geometry.Curve)) As Rhino.Geometry.Curve
      Dim rc As New Rhino.Geometry.PolyCurve()
      For i As Integer = 0 To segments.Count - 1
        rc.Append(segments(i))
      Next
      Return rc
    End Function

    Friend Shared Function ShatterCurve(ByVal crv As Rhino.Geometry.Curve) As List(Of Rhino.Geometry.Curve)
      ' Uses a 1e-5 tolerance. Both parameters of each crossing, and the ends of both overlap
      ' intervals, become split points. With no events, the input curve itself, not a copy, is
      ' returned in a one-item list.
      Dim events As Rhino.Geometry.Intersect.CurveIntersections = Rhino.Geometry.Intersect.Intersection.CurveSelf(crv, 0.00001)
      If events Is Nothing OrElse events.Count = 0 Then
        Return New List(Of Rhino.Geometry.Curve)(1) From {crv}
      End If

      Dim ts As New List(Of Double)()
      For Each ev As Rhino.Geometry.Intersect.IntersectionEvent In events
        If ev.IsPoint Then
          ts.Add(ev.ParameterA)
          ts.Add(ev.ParameterB)
        ElseIf ev.IsOverlap Then
          ts.Add(ev.OverlapA.T0)
          ts.Add(ev.OverlapA.T1)
          ts.Add(ev.OverlapB.T0)
          ts.Add(ev.OverlapB.T1)
        End If
      Next

      Return ShatterCurve(crv, ts)
    End Function

    Friend Shared Function ShatterCurve(ByVal crv As Rhino.Geometry.Curve, ByVal ts As List(Of Double)) As List(Of Rhino.Geometry.Curve)
      Dim rc As New List(Of Rhino.Geometry.Curve)(ts.Count + 2)
      If crv Is Nothing Then Return rc
      If ts Is Nothing Then Return rc
      If ts.Count = 0 Then
        rc.Add(crv.DuplicateCurve)
        Return rc
      End If
      ' For a closed curve, the piece after the last split and the piece before the first are one
      ' piece across the seam. The exception is a split lying at the domain start, in which case
      ' the curve is treated as open.
      Dim closed As Boolean = crv.IsClosed

      If closed Then
        Dim t As Double = crv.Domain.T0
        For Each s As Double In ts
          If Math.Abs(s - t) < 1.0E-16 Then
            closed = False
            Exit For
          End If
        Next
      End If

      rc.Capacity = ts.Count + 1

      ' Sorts only when the list is out of order; the sort reorders the caller's list in place.
      For i As Integer = 0 To ts.Count - 1 - 1
        If ts(i) > ts(i + 1) Then
          ts.Sort()
          Exit For
        End If
      Next

      Dim domain0 As Double = crv.Domain.Min
      Dim domain1 As Double = domain0
      ' A split closer than 1e-12 to the previous cut, such as a duplicate or one at the domain
      ' start, is skipped. Invalid trims are dropped.
      For i As Integer = 0 To ts.Count - 1
        domain1 = ts(i)
        If Math.Abs(domain1 - domain0) > 1.0E-12 Then
          Dim seg As Rhino.Geometry.Curve = crv.Trim(domain0, domain1)
          If seg.IsValid Then
            rc.Add(seg)
          End If
          domain0 = domain1
        End If
      Next

      ' Example: a closed curve on [0,10] split at {3,7} gives [0,3] and [3,7]. The tail [7,10] is
      ' joined onto [0,3] across the seam and simplified (1e-6 distance, 1e-3 angle tolerance),
      ' leaving two pieces. If the join does not yield exactly one curve, the tail is added as a
      ' third piece.
      If Math.Abs(crv.Domain.Max - domain1) > 1.0E-10 Then
        Dim seg As Rhino.Geometry.Curve = crv.Trim(domain1, crv.Domain.Max)
        If seg.IsValid Then
          If closed Then
            Dim joins As Rhino.Geometry.Curve() = Rhino.Geometry.Curve.JoinCurves(New Rhino.Geometry.Curve() {rc(0), seg}, Grasshopper.Utility.DocumentTolerance())
            If joins IsNot Nothing AndAlso joins.Length = 1 Then
              Dim fixup As Rhino.Geometry.Curve = joins(0).Simplify(Rhino.Geometry.CurveSimplifyOptions.All, 0.000001, 0.001)
              If fixup Is Nothing Then
                rc(0) = joins(0)
              Else
                rc(0) = fixup
              End If
            Else
              rc.Add(seg)
            End If
          Else
            rc.Add(seg)
          End If
        End If
      End If

      Return rc
    End Function

  End Class

End Namespace
