' Draws the value tracker on the canvas as a rounded capsule containing a scrolling graph of
' recorded values against wall-clock time. Layout fixes the bounds at the pivot and clamps them to
' the minimum size. ExpireLayout throws away the cached capsule, and PrepareForRender rebuilds it
' before the next draw. Render then fills the inner rectangle with the value graphs and a timeline
' of period marks. While the tracker is unlocked, each draw also schedules another redraw, so the
' graph keeps moving forward with the clock.
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Special
  Public Class GH_ValueTrackerAttributes
    Inherits GH_ResizableAttributes(Of GH_ValueTracker)

    Public Sub New(owner As GH_ValueTracker)
      MyBase.New(owner)
      ' Default size used until the user resizes the object.
      Me.Bounds = New Rectangle(0, 0, 200, 100)
    End Sub

    Protected Overrides ReadOnly Property MinimumSize As Size
      Get
        Return New Size(100, 50)
      End Get
    End Property
    Protected Overrides ReadOnly Property SizingBorders As Padding
      Get
        Return New Padding(6)
      End Get
    End Property

    Protected Overrides Sub Layout()
      ' The size is kept from the current bounds and the position is reset to the pivot, so
      ' dragging moves the box without resizing it.
      Dim rec As RectangleF = GH_Convert.ToRectangle(Me.Bounds)
      rec.Location = Me.Pivot

      If (rec.Width < Me.MinimumSize.Width) Then
        rec.Width = Me.MinimumSize.Width
      End If
      If (rec.Height < Me.MinimumSize.Height) Then
        rec.Height = Me.MinimumSize.Height
      End If

      Me.Bounds = rec
    End Sub
    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()

      ' The capsule was built for the old bounds and message level, so it is dropped here and
      ' PrepareForRender rebuilds it on the next draw.
      If Not (m_object_box Is Nothing) Then
        m_object_box.Dispose()
        m_object_box = Nothing
      End If
    End Sub

    Protected Overrides Sub PrepareForRender(canvas As GH_Canvas)
      If (m_object_box Is Nothing) Then
        If (Me.Owner.RuntimeMessageLevel = GH_RuntimeMessageLevel.Error) Then
          m_object_box = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Error, 5, 16)
        Else
          m_object_box = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Hidden, 5, 16)
        End If

        m_object_box.AddInputGrip(Me.InputGrip.Y)
        m_object_box.AddOutputGrip(Me.OutputGrip.Y)
      End If
    End Sub
    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      If channel = GH_CanvasChannel.Wires Then
        If (Me.Owner.SourceCount > 0) Then
          Me.RenderIncomingWires(canvas.Painter, Me.Owner.Sources, Me.Owner.WireDisplay)
        End If
      End If

      If channel = GH_CanvasChannel.Objects Then
        ' The extra 10-unit margin means objects just outside the view are still drawn, while
        ' farther ones are skipped.
        If (canvas.Viewport.IsVisible(Bounds, 10) = False) Then Return
        If (Not Me.m_object_box Is Nothing) Then
          Me.m_object_box.Render(graphics, Selected, Owner.Locked, True)

          Dim rec = GH_Convert.ToRectangle(Bounds)
          ' The inner plot area sits 6 units inside the capsule, matching the 6-unit sizing
          ' border.
          rec.Inflate(-6, -6)

          If (Owner.Locked) Then
            graphics.FillRectangle(Brushes.LightGray, rec)

            m_object_box.RenderEngine.RenderIcon(graphics, Owner.Icon_24x24_Locked, 0, 0)

            GH_GraphicsUtil.ShadowRectangle(graphics, rec, 10, 50)
            graphics.DrawRectangle(Pens.Black, rec)
          Else
            graphics.FillRectangle(Brushes.White, rec)
            Try
              RenderGraphs(graphics, rec)
              RenderTimeLine(graphics, rec)
            Catch ex As Exception
              Dim hatchBrush As New HatchBrush(HatchStyle.WideUpwardDiagonal, Color.Yellow, Color.Black)
              graphics.FillRectangle(hatchBrush, rec)
              hatchBrush.Dispose()
            End Try

            GH_GraphicsUtil.ShadowRectangle(graphics, rec, 10, 50)
            graphics.DrawRectangle(Pens.Black, rec)

            ' Asks for another redraw using Owner.m_update, so the time window keeps scrolling
            ' even when no data changes.
            canvas.ScheduleRegen(Owner.m_update)
          End If
        End If
      End If
    End Sub

    Private Sub RenderGraphs(G As Graphics, rec As Rectangle)
      If Owner.Recording Is Nothing Then Return
      If Owner.Recording.Count = 0 Then Return

      'determine data limits
      Dim valLo As Double
      Dim valHi As Double
      ' The recorded minimum and maximum are used when auto-domain is on or the user domain is
      ' invalid; otherwise the fixed domain is used.
      If (Owner.m_autodomain OrElse Not Owner.m_domain.IsValid) Then
        valLo = Owner.Recording.MinimumValue
        valHi = Owner.Recording.MaximumValue
      Else
        valLo = Owner.m_domain.Min
        valHi = Owner.m_domain.Max
      End If
      ' A flat or inverted range is widened to two units around its middle, which avoids a zero
      ' divisor. For example, lo = hi = 5 gives 4..6, with valFac 0.5.
      If (valLo >= valHi) Then
        Dim mid = 0.5 * (valLo + valHi)
        valLo = mid - 1.0
        valHi = mid + 1.0
      End If
      Dim valFac As Double = 1.0 / (valHi - valLo)

      'establish time limits
      Dim tsLo As Long
      Dim tsHi As Long

      tsHi = DateTime.Now.Ticks
      ' Period is in seconds and a DateTime tick is 100 ns, so multiplying by 10,000,000 converts
      ' it to ticks. The window ends at the current time.
      tsLo = tsHi - CType(CType(Owner.Period, Long) * 10000000L, Long)

      Dim nodeCount As Integer = Owner.Recording.Count
      ' Every data point is assumed to carry as many values as the first one, and each value index
      ' becomes its own polyline.
      Dim valueCount As Integer = Owner.Recording(0).m_data.Length

      'create graph data
      Dim paths(valueCount - 1) As GraphPath
      For i As Integer = 0 To valueCount - 1
        ' Each path gets one extra slot for the flat tail added after this loop.
        paths(i) = New GraphPath(nodeCount + 1)
      Next

      For n As Integer = 0 To nodeCount - 1
        Dim nod As GH_ValueTracker.VT_DataPoint = Owner.Recording(n)

        ' rx is 0 at the start of the window and 1 at the current time. Older samples fall to the
        ' left of the plot and are hidden by the clip.
        Dim rx As Double = CType(nod.m_time - tsLo, Double) / CType(tsHi - tsLo, Double)
        Dim nx As Single = CType(rec.Left + rx * rec.Width, Single)

        For v As Integer = 0 To valueCount - 1
          Dim ry = (nod.m_data(v) - valLo) * valFac
          ' Screen Y grows downward, so larger values are drawn higher. With a range of 4..6, the
          ' value 5 lands at mid-height.
          Dim ny = CType(rec.Bottom - ry * rec.Height, Single)
          paths(v).m_data(n).X = nx
          paths(v).m_data(n).Y = ny
        Next
      Next

      For v As Integer = 0 To valueCount - 1
        ' The last value is repeated past the right edge, so each line runs flat to the border
        ' instead of stopping at the last sample.
        paths(v).m_data(nodeCount).X = CType(rec.Right + 5, Single)
        paths(v).m_data(nodeCount).Y = paths(v).m_data(nodeCount - 1).Y
      Next

      ' Render data
      G.SetClip(rec)
      ' GraphEdges needs at least two series; with a single series it stays empty and no band is
      ' filled.
      Dim edges As New GraphEdges(paths)

      'Fill region
      edges.RenderRegion(G, rec, Owner.m_graphcolour)

      'Render lines
      Dim ia As Integer = GH_GraphicsUtil.BlendInteger(1.0, 10.0, 200, 50, paths.Length)
      Dim lc As Color = Color.FromArgb(ia, Color.Black)
      Dim lt As Single = 1.0F
      Dim lp As New Pen(lc, lt)

      lp.LineJoin = LineJoin.Round
      For v As Integer = 0 To valueCount - 1
        G.DrawLines(lp, paths(v).m_data)
      Next

      G.ResetClip()
      lp.Dispose()
    End Sub
    Private Sub RenderTimeLine(G As Graphics, rec As Rectangle)
      Dim tsFoc As Long
      Dim tsBBB As Long
      Dim tsEEE As Long

      Dim tsNow As DateTime = DateTime.Now
      tsEEE = tsNow.Ticks
      tsBBB = tsEEE - CType(CType(Owner.Period, Long) * 10000000L, Long)

      'Location of most recent focus
      Dim sfoc As New DateTime(tsNow.Year, tsNow.Month, tsNow.Day, tsNow.Hour, 0, 0)
      tsFoc = sfoc.Ticks

      'Compute timeline focii
      Dim tsDel As Long = CType(CType(Owner.Period, Long) * 10000000L, Long)
      ' tsFoc is the start of the current hour, and ixTsf counts the whole periods that have
      ' passed since then. Integer division places tsC1 on the last period boundary at or before
      ' the current time.
      Dim ixTsf As Long = (tsEEE - tsFoc) \ tsDel

      ' With a period of 60 s and a time of 14:03:25, ixTsf = 205 \ 60 = 3, so tsC1 = 14:03:00. It
      ' is drawn 35/60 of the way across the window.
      Dim tsC1 As Long = tsFoc + ixTsf * tsDel

      'Draw main (current) focus
      Dim xC1 As Integer = MapOntoTimeLine(tsBBB, tsEEE, tsC1, rec)
      G.DrawLine(Pens.DarkRed, xC1, rec.Top, xC1, rec.Bottom)

      'Draw past and future focii
      Dim pp As New Pen(Color.FromArgb(30, Color.Black), 1.0F)

      Dim ts As Long
      Dim xs As Single

      ' Faint marks are drawn at every tenth of a period after the main mark, stopping at the
      ' first one that reaches the right edge.
      For s As Integer = 1 To 9
        ts = tsC1 + CType(0.1 * s * tsDel, Long)
        xs = MapOntoTimeLineSmooth(tsBBB, tsEEE, ts, rec)
        If (xs >= rec.Right) Then Exit For
        G.DrawLine(pp, xs, CType(rec.Top, Single), xs, CType(rec.Bottom, Single))
      Next
      ' The same marks are drawn going back in time until one reaches the left edge.
      For s As Integer = -1 To -9 Step -1
        ts = tsC1 + CType(0.1 * s * tsDel, Long)
        xs = MapOntoTimeLineSmooth(tsBBB, tsEEE, ts, rec)
        If (xs <= rec.Left) Then Exit For
        G.DrawLine(pp, xs, CType(rec.Top, Single), xs, CType(rec.Bottom, Single))
      Next

      pp.Dispose()

      'Draw time tags
      GH_GraphicsUtil.RenderBalloonTag(G, New DateTime(tsC1).ToLongTimeString, New PointF(xC1, rec.Bottom), rec)
    End Sub

    Private Function MapOntoTimeLine(t0 As Long, t1 As Long, t As Long, timeline As Rectangle) As Integer
      ' Maps a tick value linearly from t0..t1 onto the rectangle width. The result is floored to
      ' whole pixels for the crisp main line.
      Dim x01 As Double = (t - t0) / CType(t1 - t0, Double)
      Dim ix = CType(Math.Floor(x01 * CType(timeline.Width, Double)), Integer)
      Return timeline.X + ix
    End Function
    ''' <summary>
    ''' Same mapping as MapOntoTimeLine but without rounding, so the faint marks move smoothly as
    ''' time passes.
    ''' </summary>
    Private Function MapOntoTimeLineSmooth(t0 As Long, t1 As Long, t As Long, timeline As Rectangle) As Single
      Dim x01 As Double = (t - t0) / CType(t1 - t0, Double)
      Return timeline.X + CType(x01 * CType(timeline.Width, Double), Single)
    End Function

    Private Class GraphPath
      Public m_data As PointF()
      Public Sub New(size As Integer)
        ReDim m_data(size - 1)
      End Sub
    End Class
    ''' <summary>
    ''' For each sample index, m_lower holds the smallest screen Y over all series and m_upper the
    ''' largest, giving the outline of the band they cover. The X values come from the first series.
    ''' </summary>
    Private Class GraphEdges
      Public m_lower As PointF()
      Public m_upper As PointF()
      Public Sub New(graphs As GraphPath())
        If (graphs Is Nothing) Then Return
        If (graphs.Length < 2) Then Return

        m_lower = DirectCast(graphs(0).m_data.Clone(), PointF())
        m_upper = DirectCast(graphs(0).m_data.Clone(), PointF())

        For i As Integer = 0 To m_lower.Length - 1
          Dim yl = m_lower(i).Y
          Dim yu = m_upper(i).Y

          For g As Integer = 1 To graphs.Length - 1
            yl = Math.Min(yl, graphs(g).m_data(i).Y)
            yu = Math.Max(yu, graphs(g).m_data(i).Y)
          Next

          m_lower(i).Y = yl
          m_upper(i).Y = yu
        Next
      End Sub

      Public Sub RenderRegion(G As Graphics, rec As Rectangle, col As Color)
        If (m_lower Is Nothing) Then Return
        If (m_upper Is Nothing) Then Return

        Dim region = GetRegion()
        If (Not region Is Nothing) Then
          Dim lighter As Color = GH_GraphicsUtil.BlendColour(Color.FromArgb(50, 150, 150, 150), col, 0.25)
          Dim brush As New LinearGradientBrush(rec, lighter, col, LinearGradientMode.Horizontal)
          brush.WrapMode = WrapMode.TileFlipXY
          G.FillPath(brush, region)
          brush.Dispose()
          region.Dispose()
        End If

        Dim edge As New Pen(Color.Black, 2.5F)
        edge.LineJoin = LineJoin.Round
        edge.StartCap = LineCap.Round
        edge.EndCap = LineCap.Round

        G.DrawLines(edge, m_lower)
        For i As Integer = 0 To m_lower.Length - 2
          ' An upper segment is drawn only where the band has some height at one of its ends, so
          ' it is not drawn twice over the lower edge.
          If (m_upper(i).Y <> m_lower(i).Y OrElse m_upper(i + 1).Y <> m_lower(i + 1).Y) Then
            G.DrawLine(edge, m_upper(i), m_upper(i + 1))
          End If
        Next
        edge.Dispose()
      End Sub
      Private Function GetRegion() As GraphicsPath
        ' m_lower is reversed so that the outline runs back along one edge and forward along the
        ' other, forming a single closed figure. It is reversed again before returning because
        ' RenderRegion draws m_lower in its normal order afterward.
        Array.Reverse(m_lower)
        Dim gp As New GraphicsPath()
        gp.AddLines(m_lower)
        gp.AddLines(m_upper)
        gp.CloseFigure()
        Array.Reverse(m_lower)
        Return gp
      End Function
    End Class
  End Class
End Namespace
