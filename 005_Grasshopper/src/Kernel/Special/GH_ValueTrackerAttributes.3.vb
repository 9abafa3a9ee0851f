' Draws the value tracker as a resizable capsule holding a live plot of its recorded values over
' the last Period seconds, with a time grid anchored to whole multiples of that period.
' Layout_Internal fixes the bounds and an inner content box. ExpireLayout_Internal throws away the
' cached capsule, so Render_CreateUIObjects builds a new one. Render_Internal paints the wires and
' then the object. For unlocked trackers it calls RenderGraphs and RenderTimeLine, which share one
' time window ending at DateTime.Now, and each frame schedules another regen so the plot keeps
' scrolling. The nested GraphPath and GraphEdges classes hold the polylines and the min/max band
' around them.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Defines the Value Tracker's Visual Instance
  ''' </summary>
  Public Class GH_ValueTrackerAttributes
    Inherits GH_ResizableAttributes(Of GH_ValueTracker)

    Public Sub New(ByVal owner As GH_ValueTracker)
      MyBase.New(owner)
      ' Default size used before the first layout; Layout_Internal later moves the box to Pivot
      ' and enforces MinimumSize.
      BoundingBox = New Rectangle(0, 0, 200, 100)
      ContentBox = BoundingBox
    End Sub

    Protected Overrides ReadOnly Property MinimumSize() As Size
      Get
        Return New Size(100, 50)
      End Get
    End Property
    Protected Overrides ReadOnly Property SizingBorders() As System.Windows.Forms.Padding
      Get
        ' Six-pixel grab border on every side, matching the inset Layout_Internal applies to the
        ' content box.
        Return New Padding(6)
      End Get
    End Property
    Protected Overrides Sub Layout_Internal()
      ' Snaps the box to whole pixels before clamping, so the size and the inset stay integral.
      m_boundingbox = GH_Convert.ToRectangle(m_boundingbox)
      m_boundingbox.Location = Pivot
      If m_boundingbox.Width < MinimumSize.Width Then m_boundingbox.Width = MinimumSize.Width
      If m_boundingbox.Height < MinimumSize.Height Then m_boundingbox.Height = MinimumSize.Height
      m_contentbox = m_boundingbox
      ' A 200 by 100 box gives a 188 by 88 content box, which is the area the plot and the grey
      ' panel fill.
      m_contentbox.Inflate(-6, -6)
    End Sub
    Protected Overrides Sub ExpireLayout_Internal()
      ' Clearing the capsule makes Render_CreateUIObjects rebuild it with the new bounds and the
      ' current message level.
      If m_object_box IsNot Nothing Then
        m_object_box.Dispose()
        m_object_box = Nothing
      End If
    End Sub
    Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As GH_Canvas)
      'Create our graphical object
      If m_object_box Is Nothing Then
        ' The palette is only chosen when the capsule is built, so a change in message level shows
        ' once the layout expires.
        If m_owner.RuntimeMessageLevel = GH_RuntimeMessageLevel.Error Then
          m_object_box = GH_Capsule.CreateCapsule(m_boundingbox, GH_Palette.Error, 5, 16)
        Else
          m_object_box = GH_Capsule.CreateCapsule(m_boundingbox, GH_Palette.Hidden, 5, 16)
        End If
        m_object_box.AddInputGrip(InputGrip.Y)
        m_object_box.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub

    Protected Overrides Sub Render_Internal(ByVal iCanvas As GH_Canvas, ByVal iChannel As GH_CanvasChannel)
      'First render the outgoing wires
      If iChannel = GH_CanvasChannel.Wires Then
        If m_owner.SourceCount > 0 Then RenderConnections(iCanvas.Painter, m_owner.Sources, m_owner.WireDisplay)
      End If

      If iChannel = GH_CanvasChannel.Objects Then
        ' Nothing is drawn while the box, grown by a 10 pixel margin, is off screen, and no
        ' further regen is scheduled from here either.
        If Not iCanvas.Viewport.IsVisible(BoundingBox, 10) Then Return
        If m_object_box Is Nothing Then Return  'Buggered graphical object. Something must have gone wrong

        'Render our actual object
        m_object_box.Render(iCanvas.Graphics, Selected, m_owner.Locked, True)

        'Now render a slider in the middle
        Dim sldr As Rectangle = GH_Convert.ToRectangle(ContentBox)
        ' Locked trackers show a grey panel with a half-faded icon instead of the plot.
        If m_owner.Locked = True Then
          iCanvas.Graphics.FillRectangle(Brushes.LightGray, sldr)

          'Render Icon 
          m_object_box.RenderEngine.RenderIcon(iCanvas.Graphics, m_owner.Icon_24x24_Locked, InterpolationMode.HighQualityBicubic, 0.5F, 0, 0)

          GH_GraphicsUtil.RectangleShadow(iCanvas.Graphics, sldr, 10, 50)
          iCanvas.Graphics.DrawRectangle(Pens.Black, sldr)
        Else
          iCanvas.Graphics.FillRectangle(Brushes.White, sldr)

          'Render a shaded rectangle.
          Try
            ' Any exception while plotting, for example a data point holding fewer values than the
            ' first one, ends in the yellow and black hatch fill rather than leaving
            ' Render_Internal.
            RenderGraphs(iCanvas.Graphics, sldr)
            RenderTimeLine(iCanvas.Graphics, sldr)
          Catch ex As Exception
            Dim br As New HatchBrush(HatchStyle.WideUpwardDiagonal, Color.Yellow, Color.Black)
            iCanvas.Graphics.FillRectangle(br, sldr)
            br.Dispose()
          End Try
          GH_GraphicsUtil.RectangleShadow(iCanvas.Graphics, sldr, 10, 50)
          iCanvas.Graphics.DrawRectangle(Pens.Black, sldr)
          ' Asks for another redraw with the owner's m_update value, so the window and grid keep
          ' moving even when no new data arrives.
          iCanvas.ScheduleRegen(m_owner.m_update)
        End If
      End If

    End Sub

    Private Sub RenderGraphs(ByVal G As Graphics, ByVal rec As Rectangle)

      If m_owner.Recording Is Nothing Then
        Return
      End If
      If m_owner.Recording.Count = 0 Then
        Return
      End If

      Dim minval As Double
      Dim maxval As Double
      ' Uses the recorded extremes when auto-domain is on or the stored domain is invalid;
      ' otherwise it uses the user domain, and values outside that domain land beyond the box and
      ' are clipped.
      If m_owner.m_autodomain OrElse Not m_owner.m_domain.IsValid Then
        minval = m_owner.Recording.MinimumValue
        maxval = m_owner.Recording.MaximumValue
      Else
        minval = m_owner.m_domain.Min
        maxval = m_owner.m_domain.Max
      End If
      ' A range whose minimum isn't below its maximum becomes two units around its midpoint, e.g.
      ' all values at 5 give 4 to 6, which keeps factor finite.
      If minval >= maxval Then
        Dim avg As Double = (minval + maxval) * 0.5
        minval = avg - 1
        maxval = avg + 1
      End If

      Dim factor As Double = 1.0 / (maxval - minval)

      'Establish maximum time interval (in ticks)
      Dim t_stamp As Long = DateTime.Now.Ticks
      Dim t_max As Long = t_stamp - m_owner.Period * TimeSpan.TicksPerSecond
      Dim pts As Integer = m_owner.Recording.Count
      ' The number of graphs comes from the first data point, and every later point is indexed
      ' with that same count.
      Dim edt As Integer = m_owner.Recording(0).m_data.Length
      Dim graphs(edt - 1) As GraphPath
      For i = 0 To edt - 1
        ' One extra slot per graph holds the tail point added after the loop.
        graphs(i) = New GraphPath(pts + 1)
      Next

      For j As Integer = 0 To pts - 1
        Dim dpt As GH_ValueTracker.VT_DataPoint = m_owner.Recording(j)
        ' Now maps to the right edge and Period seconds ago to the left. With Period 10, a sample
        ' 5 seconds old sits at mid width, and older samples fall left of the box and are clipped.
        Dim rx As Double = CDbl(dpt.m_time - t_max) / CDbl(t_stamp - t_max)
        Dim px As Single = Convert.ToSingle(rec.Left + rx * rec.Width)

        For k As Integer = 0 To edt - 1
          ' The minimum maps to the bottom edge and the maximum to the top, since screen Y grows
          ' downward.
          Dim ty As Double = (dpt.m_data(k) - minval) * factor
          Dim py As Single = Convert.ToSingle(rec.Bottom - ty * rec.Height)
          graphs(k).m_data(j).X = px
          graphs(k).m_data(j).Y = py
        Next
      Next

      For i = 0 To edt - 1
        ' The tail repeats the last Y 5 pixels past the right edge, so each line runs flat to the
        ' border until the next sample arrives.
        graphs(i).m_data(pts).X = rec.Right + 5
        graphs(i).m_data(pts).Y = graphs(i).m_data(pts - 1).Y
      Next

      G.SetClip(rec)

      Dim regions As New GraphEdges(graphs)
      regions.RenderRegion(G, rec, m_owner.m_graphcolour)

      ' Line opacity is derived from the number of graphs through BlendByte, so the thin lines
      ' change with how many are drawn.
      Dim lc As Integer = GH_GraphicsUtil.BlendByte(1, 10, 200, 50, graphs.Length)
      Dim lcolour As Color = Color.FromArgb(lc, Color.Black)
      Dim pen As New Pen(lcolour, 1.0F)
      pen.LineJoin = LineJoin.Round
      For i = 0 To edt - 1
        G.DrawLines(pen, graphs(i).m_data)
      Next

      G.ResetClip()
      pen.Dispose()

    End Sub

    ''' <summary>
    ''' Draws a dark red marker at the latest whole multiple of Period counted from the start of the
    ''' current hour. Faint lines mark each tenth of a period around it, and a balloon shows the
    ''' marker's clock time.
    ''' </summary>
    Private Sub RenderTimeLine(ByVal G As Graphics, ByVal rec As Rectangle)

      'Establish maximum time interval (in ticks)
      Dim t_now As DateTime = DateTime.Now
      Dim t_stamp As Long = t_now.Ticks
      Dim t_max As Long = t_stamp - m_owner.Period * TimeSpan.TicksPerSecond

      Dim gt_ticks As Long = New DateTime(t_now.Year, t_now.Month, t_now.Day, t_now.Hour, 0, 0).Ticks
      Dim dt_ticks As Long = m_owner.Period * TimeSpan.TicksPerSecond
      ' With Period 10 at 14:37:23, the 2243 seconds since 14:00 hold 224 whole periods, so
      ' centertick is 14:37:20. It lies within the last period, so it always falls inside the
      ' window.
      Dim numticks As Long = (t_stamp - gt_ticks) \ dt_ticks
      Dim centertick As Long = gt_ticks + numticks * dt_ticks
      ' The marker uses the floored integer mapping to sit on a whole pixel column, while the
      ' tenth lines use the fractional mapping.
      Dim ctx As Integer = MapOntoTimeLine(t_max, t_stamp, centertick, rec)

      G.DrawLine(Pens.DarkRed, ctx, rec.Top, ctx, rec.Bottom)

      Dim capscolour As Color = Color.FromArgb(30, Color.Black)
      Dim pen As New Pen(capscolour, 1.0F)
      ' Steps right from the marker and stops at the first line that would reach the right edge;
      ' the next loop does the same toward the left edge.
      For i = 1 To 9
        Dim st As Long = centertick + Convert.ToInt64(0.1 * i * dt_ticks)
        Dim sx As Single = MapOntoTimeLineSmooth(t_max, t_stamp, st, rec)
        If sx >= rec.Right Then Exit For
        G.DrawLine(pen, sx, rec.Top, sx, rec.Bottom)
      Next
      For i = -1 To -9 Step -1
        Dim st As Long = centertick + Convert.ToInt64(0.1 * i * dt_ticks)
        Dim sx As Single = MapOntoTimeLineSmooth(t_max, t_stamp, st, rec)
        If sx <= rec.Left Then Exit For
        G.DrawLine(pen, sx, rec.Top, sx, rec.Bottom)
      Next
      pen.Dispose()

      Dim txt As String = New DateTime(centertick).ToLongTimeString()
      GH_GraphicsUtil.RenderBalloonTag(G, txt, New PointF(ctx, rec.Bottom), rec)

    End Sub

    ''' <summary>
    ''' Linear map that sends t0 to the left edge and t1 to the right edge of the timeline
    ''' rectangle.
    ''' </summary>
    Private Function MapOntoTimeLine(ByVal t0 As Long, ByVal t1 As Long, ByVal t As Long, ByVal timeline As Rectangle) As Integer
      Dim rx As Double = CDbl(t - t0) / CDbl(t1 - t0)
      Return timeline.X + Convert.ToInt32(Math.Floor(rx * timeline.Width))
    End Function
    Private Function MapOntoTimeLineSmooth(ByVal t0 As Long, ByVal t1 As Long, ByVal t As Long, ByVal timeline As Rectangle) As Single
      Dim rx As Double = CDbl(t - t0) / CDbl(t1 - t0)
      Return timeline.X + Convert.ToSingle(rx * timeline.Width)
    End Function

    Private Class GraphPath
      Public Sub New(ByVal size As Integer)
        m_data = New PointF(size - 1) {}
      End Sub
      Public m_data() As PointF
    End Class
    ''' <summary>
    ''' Holds the envelope of all graphs: for each point index, the first graph's X together with
    ''' the smallest and largest screen Y found among the graphs.
    ''' </summary>
    Private Class GraphEdges

      Public Sub New(ByVal graphs() As GraphPath)
        If graphs Is Nothing Then Return
        ' With fewer than two graphs both arrays stay Nothing and RenderRegion draws nothing,
        ' which leaves only the thin lines.
        If graphs.Length < 2 Then Return

        ' Cloning keeps the first graph's X values, which every graph shares because RenderGraphs
        ' computes X per sample.
        m_lower = CType(graphs(0).m_data.Clone, PointF())
        m_upper = CType(graphs(0).m_data.Clone, PointF())
        For i = 0 To m_lower.Length - 1
          Dim loY As Single = m_lower(i).Y
          Dim hiY As Single = m_upper(i).Y
          For k = 1 To graphs.Length - 1
            loY = Math.Min(loY, graphs(k).m_data(i).Y)
            hiY = Math.Max(hiY, graphs(k).m_data(i).Y)
          Next
          ' m_lower ends up with the smallest screen Y, which is the visually higher edge of the
          ' band.
          m_lower(i).Y = loY
          m_upper(i).Y = hiY
        Next
      End Sub

      Public Sub RenderRegion(ByVal G As Graphics, ByVal rec As Rectangle, ByVal col As Color)
        If m_lower Is Nothing Then Return
        If m_upper Is Nothing Then Return

        Dim region As GraphicsPath = GetRegion()
        If region IsNot Nothing Then
          Dim c0 As Color = GH_GraphicsUtil.Colour_Blend(Color.FromArgb(50, 150, 150, 150), col, 0.25)
          Dim hgb As New LinearGradientBrush(rec, c0, col, LinearGradientMode.Horizontal)
          ' Flipped tiling mirrors the gradient instead of restarting it where the band's tail
          ' reaches past rec.
          hgb.WrapMode = WrapMode.TileFlipXY
          G.FillPath(hgb, region)
          hgb.Dispose()
          region.Dispose()
        End If

        Dim lpen As New Pen(Color.Black, 2.5F)
        lpen.LineJoin = LineJoin.Round
        lpen.StartCap = LineCap.Round
        lpen.EndCap = LineCap.Round

        G.DrawLines(lpen, m_lower)
        For i = 0 To m_lower.Length - 2
          Dim draw As Integer = 0
          ' The second edge is stroked only where the band has thickness at either end of a
          ' segment, so it isn't drawn over m_lower where all graphs coincide.
          If m_upper(i).Y <> m_lower(i).Y OrElse m_upper(i + 1).Y <> m_lower(i + 1).Y Then draw = 1
          If draw = 1 Then G.DrawLine(lpen, m_upper(i), m_upper(i + 1))
        Next
        lpen.Dispose()
      End Sub

      Private Function GetRegion() As GraphicsPath
        ' The outline runs right to left along one edge and back along the other, closing into a
        ' band that doesn't cross itself. The second reverse restores time order before
        ' RenderRegion strokes m_lower.
        Array.Reverse(m_lower)
        Dim gp As New GraphicsPath
        gp.AddLines(m_lower)
        gp.AddLines(m_upper)
        gp.CloseFigure()
        Array.Reverse(m_lower)
        Return gp
      End Function

      Public m_lower() As PointF
      Public m_upper() As PointF

    End Class

  End Class

End Namespace
