' Builds progressively simplified versions of a polyline. Each level fits a cubic curve to every
' stored segment within a tolerance, resamples it at roughly even parameter steps, smooths the
' samples by averaging neighbours and joins the pieces. The indexer reads the original and the
' segments that CreateSegments stored, so CreateSegments must run before any level above zero is
' requested. The shared helpers also work alone: ReducePolyline smooths a copy and then fits it,
' and AppendCurveToPath turns a polyline into GDI+ path lines.
Imports RMA

Namespace Grasshopper.Kernel.Special
  Public Class GH_PolylineReductor

#Region " Members "

    Protected m_Original As OpenNURBS.OnPolyline
    ''' <summary>
    ''' Each entry is reduced on its own by the indexer, and the results are appended in list order.
    ''' CreateSegments adds one full copy of the original per call, so a second call doubles the
    ''' output.
    ''' </summary>
    Protected m_Segments As New List(Of OpenNURBS.OnPolyline)

#End Region

#Region " Constructor "

    Sub New(ByVal nPolyline As OpenNURBS.OnPolyline)
      m_Original = nPolyline
    End Sub
    ''' <summary>
    ''' After this the segment list is Nothing, so neither CreateSegments nor the indexer above
    ''' level zero may be used on this instance again.
    ''' </summary>
    Sub Dispose()
      m_Original = Nothing
      m_Segments.Clear()
      m_Segments = Nothing
    End Sub

    Sub CreateSegments(ByVal iAngleThreshold As Double)
      m_Segments.Add(New OpenNURBS.OnPolyline(m_Original))
    End Sub
    Private Function SegmentWeight(ByVal vertex_index As Integer) As Double
      If vertex_index = 0 Then Return 0.0
      If vertex_index = m_Original.Count - 1 Then Return 0.0

      Return SegmentWeight(m_Original(vertex_index - 1), m_Original(vertex_index), m_Original(vertex_index + 1))
    End Function
    Private Function SegmentWeight(ByVal A As OpenNURBS.IOn3dPoint, ByVal B As OpenNURBS.IOn3dPoint, ByVal C As OpenNURBS.IOn3dPoint) As Double
      Dim va As New OpenNURBS.On3dVector(A.x - B.x, A.y - B.y, A.z - B.z)
      Dim vc As New OpenNURBS.On3dVector(C.x - B.x, C.y - B.y, C.z - B.z)

      If Not va.Unitize Then Return 0.0
      If Not vc.Unitize Then Return 0.0

      Dim chord As Double = ((va.x - vc.x) ^ 2 + (va.y - vc.y) ^ 2 + (va.z - vc.z) ^ 2)
      chord = Math.Sqrt(chord)

      Return 2 * Math.Asin(0.5 * chord)
    End Function
#End Region

#Region " Properties "

    ReadOnly Property OriginalPolyline() As OpenNURBS.OnPolyline
      Get
        Return m_Original
      End Get
    End Property
    ''' <summary>
    ''' Level 0 returns the original object itself, and negative levels return Nothing. For level n
    ''' the fit tolerance is n*0.1 and the number of smoothing passes is n, capped at 20: level 3
    ''' fits at 0.3 and smooths three times, while level 25 fits at 2.5 and smooths twenty times.
    ''' With no stored segments the result is an empty polyline.
    ''' </summary>
    Default ReadOnly Property ReducedPolyline(ByVal Red_Set_Index As Integer) As OpenNURBS.OnPolyline
      Get
        If Red_Set_Index < 0 Then Return Nothing
        If Red_Set_Index = 0 Then Return m_Original

        Dim threshold_base As Double = Red_Set_Index * 0.1
        Dim smooth_base As Integer = Math.Min(Convert.ToInt32(1.0 * Red_Set_Index), 20)

        Dim total As New OpenNURBS.OnPolyline
        For Each iSegment As OpenNURBS.OnPolyline In m_Segments

          Dim reduced As OpenNURBS.OnPolyline = SimplifyPolyline(iSegment, threshold_base)
          For s As Integer = 1 To smooth_base
            SmoothPolyline(reduced)
          Next
          For i As Integer = 0 To reduced.Count - 1
            total.Append(reduced(i))
          Next

        Next

        ' Clean runs once on the joined result rather than per segment, so it also sees the points
        ' where consecutive segments meet.
        total.Clean()
        Return total
      End Get
    End Property

#End Region

    ''' <summary>
    ''' Works on a copy, so P is left unchanged. One smoothing pass with weight 1 runs before the
    ''' fit.
    ''' </summary>
    Public Shared Function ReducePolyline(ByVal P As OpenNURBS.IOnPolyline, ByVal Tolerance As Double) As OpenNURBS.OnPolyline
      Dim C As New OpenNURBS.OnPolyline(P)

      SmoothPolyline(C)
      Return SimplifyPolyline(C, Tolerance)
    End Function

    ''' <summary>
    ''' Updates C in place and keeps both end points fixed; each interior point becomes (previous +
    ''' BaseWeight*current + next)/(2+BaseWeight). Because the loop runs forward, C(i-1) already
    ''' holds its smoothed value when C(i) is computed. With weight 1, y values 0, 3, 0 give a
    ''' middle value of 1. Polylines with fewer than three points have no interior and are left
    ''' untouched.
    ''' </summary>
    Public Shared Sub SmoothPolyline(ByVal C As OpenNURBS.OnPolyline, Optional ByVal BaseWeight As Integer = 1)
      If C.Count < 3 Then Exit Sub

      Dim d As Double = 1 / (2 + BaseWeight)
      For i As Integer = 1 To C.Count - 2
        C(i).x = d * (C(i - 1).x + BaseWeight * C(i).x + C(i + 1).x)
        C(i).y = d * (C(i - 1).y + BaseWeight * C(i).y + C(i + 1).y)
        C(i).z = d * (C(i - 1).z + BaseWeight * C(i).z + C(i + 1).z)
      Next
    End Sub
    Public Shared Function SimplifyPolyline(ByVal P As OpenNURBS.IOnPolyline, ByVal tolerance As Double) As OpenNURBS.OnPolyline
      '*** FIT CURVE ***
      Dim polyline_curve As New OpenNURBS.OnPolylineCurve(P)
      ' Fits a degree 3 curve to the polyline within the given tolerance.
      Dim fit_curve As OpenNURBS.OnNurbsCurve = Rhino.RhUtil.RhinoFitCurve(polyline_curve, 3, tolerance, 1.0)

      Dim fc_length As Double = 0.0
      Call fit_curve.GetLength(fc_length)

      ' Uses about one sample interval per 5 units of fitted length, and at least one. A length of
      ' 23 gives Convert.ToInt32(4.6) = 5 intervals and six points; a length of 2 rounds to 0
      ' intervals, is raised to 1 and yields only the two end points.
      Dim fc_pointcount As Integer = Math.Max(1, Convert.ToInt32(fc_length / 5.0))
      ' Steps are equal in curve parameter, not in arc length, so the spacing along the curve can
      ' vary.
      Dim fc_pointpar As Double = fit_curve.Domain.Length / fc_pointcount

      Dim idxPts As New OpenNURBS.OnPolyline
      For i As Integer = 0 To fc_pointcount
        Dim t As Double = fit_curve.Domain.Min + i * fc_pointpar
        ' The last sample uses Domain.Max directly, so accumulated step rounding cannot leave the
        ' end point short of the curve end.
        If i = fc_pointcount Then t = fit_curve.Domain.Max
        idxPts.Append(fit_curve.PointAt(t))
      Next

      Return idxPts
    End Function

    Private Shared Sub DP_Recursion(ByVal P As OpenNURBS.IOnPolyline, ByVal vertex_tag() As Boolean, ByVal tolerance As Double, ByVal A As Integer, ByVal B As Integer)
      If B <= A + 1 Then Exit Sub

      Dim Line As New OpenNURBS.OnLine(P(A), P(B))

      Dim threshold As Double
      Dim maxdist As Double = 0.0
      Dim index As Integer = A
      For i As Integer = A + 1 To B - 1
        threshold = Line.DistanceTo(P(i))
        If threshold > maxdist Then
          maxdist = threshold
          index = i
        End If
      Next

      If (maxdist > tolerance) Then
        vertex_tag(index) = True
        DP_Recursion(P, vertex_tag, tolerance, A, index)
        DP_Recursion(P, vertex_tag, tolerance, index, B)
      End If
    End Sub

    ''' <summary>
    ''' Only x and y are used, so z is dropped. A vertex is skipped when it lies within 0.5 of the
    ''' preceding input vertex, measured in 3D, not of the last kept point. StartFigure keeps the
    ''' new lines from joining any earlier figure in P, and nothing is added unless at least two
    ''' points remain.
    ''' </summary>
    Public Shared Sub AppendCurveToPath(ByVal P As Drawing2D.GraphicsPath, ByVal C As OpenNURBS.IOnPolyline)
      If C.Count < 2 Then Exit Sub

      Dim PF As New List(Of PointF)
      Dim px As Single = Convert.ToSingle(C(0).x)
      Dim py As Single = Convert.ToSingle(C(0).y)

      PF.Add(New PointF(px, py))
      For i As Integer = 1 To C.Count - 1
        If C(i).DistanceTo(C(i - 1)) < 0.5 Then Continue For

        px = Convert.ToSingle(C(i).x)
        py = Convert.ToSingle(C(i).y)
        PF.Add(New PointF(px, py))
      Next

      If PF.Count < 2 Then Exit Sub
      P.StartFigure()
      P.AddLines(PF.ToArray)
    End Sub

  End Class
End Namespace
