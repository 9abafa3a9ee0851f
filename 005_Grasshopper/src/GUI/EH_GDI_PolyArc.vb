' Collects planar line and arc segments, with Nothing entries as figure breaks, and turns them
' into a GDI+ GraphicsPath. The coordinate overloads build points at z = 0 and forward to the
' point or arc overloads, which append an OnLineCurve or OnArcCurve to the shared segment list.
' ToPath walks that list in insertion order: a break closes the current figure, arcs become chains
' of straight lines, and lines are added directly.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI

  Public Class EH_GDI_PolyArc
    ''' <summary>
    ''' Segments in drawing order; a Nothing entry is a figure break, not a curve.
    ''' </summary>
    Private m_segments As System.Collections.Generic.List(Of RMA.OpenNURBS.OnCurve)

    Public Sub New()
      m_segments = New System.Collections.Generic.List(Of RMA.OpenNURBS.OnCurve)
    End Sub
    Public Sub New(ByVal other As EH_GDI_PolyArc)
      m_segments = New System.Collections.Generic.List(Of RMA.OpenNURBS.OnCurve)
      ' Only the list is new; its entries are the same curve objects that other holds.
      m_segments.AddRange(other.m_segments)
    End Sub

    Public Sub StartNewPath()
      ' ToPath closes the figure built so far when it reaches this Nothing entry.
      m_segments.Add(Nothing)
    End Sub

    Public Sub AppendLine(ByVal Ax As Double, ByVal Ay As Double, ByVal Bx As Double, ByVal By As Double)
      AppendLine(New RMA.OpenNURBS.On3dPoint(Ax, Ay, 0.0), New RMA.OpenNURBS.On3dPoint(Bx, By, 0.0))
    End Sub
    Public Sub AppendLine(ByVal A As RMA.OpenNURBS.IOn3dPoint, ByVal B As RMA.OpenNURBS.IOn3dPoint)
      m_segments.Add(New RMA.OpenNURBS.OnLineCurve(A, B))
    End Sub

    Public Sub AppendArc(ByVal Ax As Double, ByVal Ay As Double, ByVal Bx As Double, ByVal By As Double, ByVal Tx As Double, ByVal Ty As Double)
      AppendArc(New RMA.OpenNURBS.On3dPoint(Ax, Ay, 0.0), New RMA.OpenNURBS.On3dPoint(Bx, By, 0.0), New RMA.OpenNURBS.On3dVector(Tx, Ty, 0.0))
    End Sub
    Public Sub AppendArc(ByVal A As RMA.OpenNURBS.IOn3dPoint, ByVal B As RMA.OpenNURBS.IOn3dPoint, ByVal Ta As RMA.OpenNURBS.IOn3dVector)
      Dim iArc As New RMA.OpenNURBS.OnArc()
      ' The arc starts at A with tangent Ta there and ends at B.
      iArc.Create(A, Ta, B)
      AppendArc(iArc)
    End Sub

    Public Sub AppendArc3Pt(ByVal Ax As Double, ByVal Ay As Double, ByVal Bx As Double, ByVal By As Double, ByVal Cx As Double, ByVal Cy As Double)
      AppendArc3Pt(New RMA.OpenNURBS.On3dPoint(Ax, Ay, 0.0), New RMA.OpenNURBS.On3dPoint(Bx, By, 0.0), New RMA.OpenNURBS.On3dPoint(Cx, Cy, 0.0))
    End Sub
    Public Sub AppendArc3Pt(ByVal A As RMA.OpenNURBS.IOn3dPoint, ByVal B As RMA.OpenNURBS.IOn3dPoint, ByVal C As RMA.OpenNURBS.IOn3dPoint)
      AppendArc(New RMA.OpenNURBS.OnArc(A, B, C))
    End Sub

    Public Sub AppendArc(ByVal Arc As RMA.OpenNURBS.IOnArc)
      m_segments.Add(New RMA.OpenNURBS.OnArcCurve(Arc))
    End Sub

    Public Function ToPath() As System.Drawing.Drawing2D.GraphicsPath
      Dim iPath As New System.Drawing.Drawing2D.GraphicsPath()

      For Each iSeg As RMA.OpenNURBS.OnCurve In m_segments
        If (iSeg Is Nothing) Then
          iPath.CloseFigure()
        Else
          If (TypeOf iSeg Is RMA.OpenNURBS.OnArcCurve) Then
            With CType(iSeg, RMA.OpenNURBS.OnArcCurve)
              ' One chord per 10 degrees, e.g. 90° gives 9 chords; 4° gives 0, which is raised to
              ' 1, a single chord.
              Dim iSegments As Integer = CInt(0.1 * .AngleDegrees())
              If (iSegments < 1) Then iSegments = 1
              Dim iPolyPoint As RMA.OpenNURBS.On3dPoint = Nothing

              For k As Integer = 0 To iSegments
                ' Maps the fraction k/iSegments into the arc's domain, so k = 0 and k = iSegments
                ' land on the arc's ends.
                Dim iPolyT As Double = .Domain().ParameterAt(CDbl(k) / CDbl(iSegments))
                Dim iPoint As RMA.OpenNURBS.On3dPoint = .PointAt(iPolyT)

                ' The first point only seeds iPolyPoint; each later point adds a chord from the
                ' one before.
                If (Not iPolyPoint Is Nothing) Then iPath.AddLine(CType(iPolyPoint.x, Single), CType(iPolyPoint.y, Single), CType(iPoint.x, Single), CType(iPoint.y, Single))
                iPolyPoint = iPoint
              Next k
            End With
          Else
            ' The z coordinate is dropped, and x and y are narrowed to Single for GDI+.
            iPath.AddLine(CType(iSeg.PointAtStart.x, Single), CType(iSeg.PointAtStart.y, Single), CType(iSeg.PointAtEnd.x, Single), CType(iSeg.PointAtEnd.y, Single))
          End If
        End If
      Next

      Return iPath
    End Function

  End Class

End Namespace
