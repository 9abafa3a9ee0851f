' Tracks a set of numbers over time and plots them live inside a resizable canvas box. On every
' data collection the parameter flattens its tree into one array of doubles, with NaN for null or
' invalid items. It then stamps that array with the time, appends it to a VT_Recording and trims
' samples that have aged past the period. At render time the attributes read that recording, scale
' the values to either the recorded limits or a user domain, and draw a shaded envelope, one line
' per value and a time grid. They then ask the canvas for another redraw after the update
' interval, which keeps the graph scrolling.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Attributes

Imports Rhino
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Display side of the tracker. It holds only the cached capsule and takes the recording and
  ''' settings from Owner on each render.
  ''' </summary>
  Public Class GH_ValueTrackerAttributes
    Inherits GH_ResizableAttributes(Of GH_ValueTracker)

    Public Sub New(owner As GH_ValueTracker)
      MyBase.New(owner)
      ' Default box of 200 by 100 pixels. Later layouts keep it unless it falls below MinimumSize.
      Me.Bounds = New Rectangle(0, 0, 200, 100)
    End Sub

    ''' <summary>
    ''' Layout enforces this on each axis independently.
    ''' </summary>
    Protected Overrides ReadOnly Property MinimumSize As System.Drawing.Size
      Get
        Return New Size(100, 50)
      End Get
    End Property

    ''' <summary>
    ''' A 6 pixel band for resize grips, the same width the graph panel is inset by.
    ''' </summary>
    Protected Overrides ReadOnly Property SizingBorders As Padding
      Get
        Return New Padding(6)
      End Get
    End Property

    ''' <summary>
    ''' Moves the box to the pivot and grows width and height up to the minimum independently; it
    ''' never shrinks the box.
    ''' </summary>
    Protected Overrides Sub Layout()

      Dim rec As RectangleF = GH_Convert.ToRectangle(Me.Bounds)
      rec.Location = Me.Pivot
      If rec.Width < Me.MinimumSize.Width Then rec.Width = Me.MinimumSize.Width
      If rec.Height < Me.MinimumSize.Height Then rec.Height = Me.MinimumSize.Height
      Me.Bounds = rec

    End Sub

    ''' <summary>
    ''' Disposing the capsule forces PrepareForRender to build a fresh one that matches the new
    ''' bounds.
    ''' </summary>
    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()
      If Not (m_object_box Is Nothing) Then
        m_object_box.Dispose()
        m_object_box = Nothing
      End If
    End Sub


    ''' <summary>
    ''' Nothing whenever the layout has expired; Render skips the body until PrepareForRender has
    ''' rebuilt the capsule.
    ''' </summary>
    Private m_object_box As GH_Capsule = Nothing
    ''' <summary>
    ''' The error palette is picked only when the capsule is built, so an error raised later shows
    ''' after the next layout expiry.
    ''' </summary>
    Protected Overrides Sub PrepareForRender(canvas As GH_Canvas)
      If (m_object_box Is Nothing) Then
        If (Me.Owner.RuntimeMessageLevel = GH_RuntimeMessageLevel.[Error]) Then
          m_object_box = GH_Capsule.CreateCapsule(Me.Bounds, GH_Palette.Error, 5, 16)
        Else
          m_object_box = GH_Capsule.CreateCapsule(Me.Bounds, GH_Palette.Hidden, 5, 16)
        End If
        ' Places the input and output grips at the standard grip heights, where incoming and
        ' outgoing wires attach.
        m_object_box.AddInputGrip(InputGrip.Y)
        m_object_box.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      ' Incoming wires are drawn only when there is at least one source.
      If (channel = GH_CanvasChannel.Wires AndAlso Me.Owner.SourceCount > 0) Then Me.RenderIncomingWires(canvas.Painter, Me.Owner.Sources, Me.Owner.WireDisplay)

      ' Everything below belongs to the objects channel.
      If (channel <> GH_CanvasChannel.Objects) Then Return

      ' The visibility test allows a margin of 10 around the bounds.
      If (canvas.Viewport.IsVisible(Me.Bounds, 10) AndAlso (Not m_object_box Is Nothing)) Then

        m_object_box.Render(graphics, Me.Selected, Me.Owner.Locked, True)
        Dim rec As Rectangle = GH_Convert.ToRectangle(Me.Bounds)
        ' Panel rectangle 6 pixels inside the capsule on every side; the graphs, grid and shadow
        ' all use it.
        rec.Inflate(-6, -6)

        ' A locked tracker shows a grey panel with the locked icon and returns before scheduling a
        ' redraw, so its display stops updating.
        If (Me.Owner.Locked) Then
          graphics.FillRectangle(Brushes.LightGray, rec)
          m_object_box.RenderEngine.RenderIcon(graphics, Me.Owner.Icon_24x24_Locked, 0, 0)
          GH_GraphicsUtil.ShadowRectangle(graphics, rec, 10, 50)
          graphics.DrawRectangle(Pens.Black, rec)
          Return
        End If

        graphics.FillRectangle(Brushes.White, rec)

        ' Drawing errors, including the division by zero from a Period of 0, are caught and shown
        ' as a yellow and black hatch over the panel.
        Try
          RenderGraphs(graphics, rec)
          RenderTimeLine(graphics, rec)
        Catch ex As Exception
          Dim brush As New Drawing2D.HatchBrush(Drawing2D.HatchStyle.WideUpwardDiagonal, Color.Yellow, Color.Black)
          graphics.FillRectangle(brush, rec)
          brush.Dispose()
        End Try

        GH_GraphicsUtil.ShadowRectangle(graphics, rec, 10, 50)
        graphics.DrawRectangle(Pens.Black, rec)

        ' Re-arms the canvas redraw after m_update. Every unlocked render calls this, so the
        ' display keeps animating at that interval even without new data.
        canvas.ScheduleRegen(Me.Owner.m_update)

      End If

    End Sub

    ''' <summary>
    ''' Maps every sample to pixel coordinates inside rec and draws the envelope band, then the
    ''' individual lines. A missing or empty recording leaves the panel white.
    ''' </summary>
    Private Sub RenderGraphs(G As Graphics, rec As Rectangle)
      If (Me.Owner.Recording Is Nothing OrElse Me.Owner.Recording.Count = 0) Then Return

      Dim min As Double
      Dim max As Double

      ' The user domain applies only when automatic mode is off and the interval is valid;
      ' otherwise the recording's limits are used.
      If (Me.Owner.m_autodomain OrElse (Not Me.Owner.m_domain.IsValid)) Then
        min = Me.Owner.Recording.MinimumValue
        max = Me.Owner.Recording.MaximumValue
      Else
        min = Me.Owner.m_domain.Min
        max = Me.Owner.m_domain.Max
      End If

      ' A zero-width or inverted range becomes two units wide around its middle. Example: limits
      ' of 5 and 5 give 4 to 6. If every recorded value is NaN, the limits are still
      ' Double.MaxValue and Double.MinValue. Their sum is 0, so the range becomes −1 to 1.
      If (min >= max) Then
        Dim middle As Double = 0.5 * (min + max)
        min = middle - 1.0
        max = middle + 1.0
      End If

      ' Reciprocal of the range, so (value − min) × rng is 0 at min and 1 at max.
      Dim rng As Double = 1.0 / (max - min)
      Dim now As Long = System.DateTime.Now.Ticks
      ' Start of the visible window, Period seconds before now, in ticks.
      Dim [then] As Long = now - (Me.Owner.Period * TimeSpan.TicksPerSecond)

      Dim pointCount As Int32 = Me.Owner.Recording.Count
      ' The line count comes from the first sample. The recording restarts whenever the count
      ' changes, so every sample matches it.
      Dim graphCount As Int32 = Me.Owner.Recording(0).m_data.Length
      Dim graphs(graphCount - 1) As GraphPath
      For i = 0 To graphCount - 1
        graphs(i) = New GraphPath(pointCount + 1)
      Next

      For n = 0 To pointCount - 1
        Dim entry As GH_ValueTracker.VT_DataPoint = Me.Owner.Recording(n)
        ' In Visual Basic, / on two Long values yields a Double, so this is a fraction rather than
        ' integer division. Example with Period 30: a sample from 6 s ago gives 0.8. An older
        ' sample gives a negative value and lands left of rec, where the clip hides it.
        Dim param As Double = (entry.m_time - [then]) / (now - [then])
        Dim xcrd As Single = Convert.ToSingle(rec.Left + (param * rec.Width))

        For m = 0 To graphCount - 1
          ' Example with a range of 0 to 4 and a rec height of 100: the value 1 gives 0.25, so
          ' ycrd = Bottom − 25. Values outside the range land above or below rec.
          Dim ycrd_norm As Double = (entry.m_data(m) - min) * rng
          Dim ycrd As Single = Convert.ToSingle(rec.Bottom - (ycrd_norm * rec.Height))

          graphs(m).m_data(n).X = xcrd
          graphs(m).m_data(n).Y = ycrd
        Next
      Next

      ' The trailing point sits 5 pixels beyond the right edge at the newest sample's height, so
      ' every line extends flat to the edge.
      For m = 0 To graphCount - 1
        graphs(m).m_data(pointCount).X = rec.Right + 5
        graphs(m).m_data(pointCount).Y = graphs(m).m_data(pointCount - 1).Y
      Next

      ' The clip is set before drawing, so points outside the window and the trailing point are
      ' cut at the panel border.
      G.SetClip(rec)

      '' Display indicative graphs
      Dim edges As New GraphEdges(graphs)
      ' The band appears only with two or more graphs; with one graph, GraphEdges builds nothing.
      edges.RenderRegion(G, rec, Me.Owner.m_graphcolour)
      ' The pen's alpha comes from GH_GraphicsUtil.BlendInteger, based on the number of graphs.
      Dim graph_colour As Color = Color.FromArgb(GH_GraphicsUtil.BlendInteger(1.0, 10.0, 200, 50, graphs.Length), Color.Black)
      Dim graph_lineweight As Single = 1.0F
      Dim pen As New Drawing.Pen(graph_colour, graph_lineweight)
      pen.LineJoin = Drawing2D.LineJoin.Round

      For i = 0 To graphCount - 1
        G.DrawLines(pen, graphs(i).m_data)
      Next

      G.ResetClip()
      pen.Dispose()
    End Sub

    ''' <summary>
    ''' Draws the time grid. It places a dark red line at the latest period boundary counted from
    ''' the start of the current hour, and up to nine faint lines at tenths of a period on either
    ''' side of it. It adds a balloon showing that boundary's clock time.
    ''' </summary>
    Private Sub RenderTimeLine(G As Graphics, rec As Rectangle)
      Dim now As DateTime = DateTime.Now
      Dim stop_tick As Long = now.Ticks()
      Dim start_tick As Long = stop_tick - (Me.Owner.Period * TimeSpan.TicksPerSecond)

      ' Anchoring to the whole hour puts the boundaries at fixed clock times for a given period,
      ' whenever recording started.
      Dim peg As New DateTime(now.Year, now.Month, now.Day, now.Hour, 0, 0)
      Dim peg_tick As Long = peg.Ticks

      Dim t_step As Long = Me.Owner.Period * TimeSpan.TicksPerSecond
      ' Counts the whole periods since the hour; a Period of 0 makes this division throw, which
      ' Render catches. Example: Period 60 at 09:41:15 gives 2475 s elapsed, so t_delta is 41.
      Dim t_delta As Long = (stop_tick - peg_tick) \ t_step
      ' Continuing the example, the boundary is 09:41:00, the latest boundary at or before now.
      Dim peg_tick_original As Long = peg_tick + t_delta * t_step
      ' The window runs from 09:40:15 to 09:41:15, so the red line sits at 75% of the width.
      Dim peg_x As Int32 = MapOntoTimeLine(start_tick, stop_tick, peg_tick_original, rec)

      G.DrawLine(Pens.DarkRed, peg_x, rec.Top, peg_x, rec.Bottom)

      Dim pen As New Pen(Color.FromArgb(30, Color.Black), 1.0F)
      ' In the example, forward ticks are drawn at 85% and 95%, and the loop stops at 105%, the
      ' first tick at or beyond the right edge.
      For n = 1 To 9
        Dim mid_tick As Long = peg_tick_original + Convert.ToInt64(0.1 * n * t_step)
        Dim mid_x As Single = MapOntoTimeLineSmooth(start_tick, stop_tick, mid_tick, rec)

        If (mid_x >= rec.Right) Then Exit For
        G.DrawLine(pen, mid_x, rec.Top, mid_x, rec.Bottom)
      Next

      ' Backward ticks are drawn at 65% down to 5%, and the loop stops at −5%.
      For n = -1 To -9 Step -1
        Dim mid_tick As Long = peg_tick_original + Convert.ToInt64(0.1 * n * t_step)
        Dim mid_x As Single = MapOntoTimeLineSmooth(start_tick, stop_tick, mid_tick, rec)

        If (mid_x <= rec.Left) Then Exit For
        G.DrawLine(pen, mid_x, rec.Top, mid_x, rec.Bottom)
      Next
      pen.Dispose()

      ' The balloon sits at the foot of the red line, with rec passed as its bounding area.
      GH_GraphicsUtil.RenderBalloonTag(G, New DateTime(peg_tick_original).ToLongTimeString(), New PointF(peg_x, rec.Bottom), rec)
    End Sub

    ''' <summary>
    ''' Maps an absolute Tick-time onto an control.
    ''' </summary>
    ''' <param name="t0">Tick-time at start of timeline.</param>
    ''' <param name="t1">Tick-time at end of timeline.</param>
    ''' <param name="t">Tick-time to map onto timeline.</param>
    ''' <param name="timeline">Timeline boundary.</param>
    ''' <returns>Position in client space.</returns>
    Private Function MapOntoTimeLine(t0 As Long, t1 As Long, t As Long, timeline As Rectangle) As Int32

      ' Fraction of the way from t0 to t1, computed in Double. The result is floored to a whole
      ' pixel, and times outside t0 to t1 map outside the rectangle.
      Dim param As Double = (t - t0) / (t1 - t0)
      Return timeline.X + Convert.ToInt32(Math.Floor(param * timeline.Width))

    End Function

    ''' <summary>
    ''' The same mapping kept as a Single, so the faint grid lines land at sub-pixel positions.
    ''' </summary>
    Private Function MapOntoTimeLineSmooth(t0 As Long, t1 As Long, t As Long, timeline As Rectangle) As Single

      Dim param As Double = (t - t0) / (t1 - t0)
      Return timeline.X + Convert.ToSingle(param * timeline.Width)

    End Function

    ''' <summary>
    ''' Point list for one value series: one slot per sample plus one trailing slot.
    ''' </summary>
    Private Class GraphPath
      Public Sub New(size As Int32)
        m_data = New PointF(size - 1) {}
      End Sub

      Public m_data() As PointF
    End Class

    ''' <summary>
    ''' Per-index vertical extremes across all series, used to shade the band the series span.
    ''' </summary>
    Private Class GraphEdges
      Public Sub New(graphs() As GraphPath)
        ' Nothing is built for fewer than two series, which turns RenderRegion into a no-op. Every
        ' series must have the same length.
        If (Not graphs Is Nothing) AndAlso (graphs.Length >= 2) Then
          ' The clones carry over the shared X coordinates; only Y is replaced. Screen Y grows
          ' downward, so m_lower ends up on the highest values and m_upper on the lowest. Example:
          ' Y values of 12, 40 and 25 at one index give 12 and 40.
          m_lower = CType(graphs(0).m_data.Clone(), PointF())
          m_upper = CType(graphs(0).m_data.Clone(), PointF())
          For i As Int32 = 0 To m_lower.Length - 1
            Dim lower As Single = m_lower(i).Y
            Dim upper As Single = m_upper(i).Y
            For g As Int32 = 1 To graphs.Length - 1
              lower = Math.Min(lower, graphs(g).m_data(i).Y)
              upper = Math.Max(upper, graphs(g).m_data(i).Y)
            Next
            m_lower(i).Y = lower
            m_upper(i).Y = upper
          Next
        End If
      End Sub

      ''' <summary>
      ''' Shades the band with a horizontal gradient across rec, from a faint grey blended with col
      ''' to col itself. It then outlines the band with a 2.5 pixel black pen with round joins and
      ''' caps.
      ''' </summary>
      Public Sub RenderRegion(G As Graphics, rec As Rectangle, col As Color)
        If (m_lower Is Nothing OrElse m_upper Is Nothing) Then Return

        Dim path As Drawing2D.GraphicsPath = Me.GetRegion

        If (Not path Is Nothing) Then
          Dim region_col As Color = GH_GraphicsUtil.BlendColour(Color.FromArgb(50, 150, 150, 150), col, 0.25)
          Dim brush As New Drawing2D.LinearGradientBrush(rec, region_col, col, Drawing2D.LinearGradientMode.Horizontal)
          ' Outside rec the gradient is mirrored rather than restarted.
          brush.WrapMode = Drawing2D.WrapMode.TileFlipXY
          G.FillPath(brush, path)
          brush.Dispose()
          path.Dispose()
        End If

        Dim pen As New Drawing.Pen(Color.Black, 2.5F)
        pen.LineJoin = Drawing2D.LineJoin.Round
        pen.StartCap = Drawing2D.LineCap.Round
        pen.EndCap = Drawing2D.LineCap.Round

        ' The m_lower edge is drawn in full.
        G.DrawLines(pen, m_lower)

        ' A segment of the m_upper edge is drawn only where the band has height at one end or
        ' both. Where all series coincide at both ends the two edges overlap, so the segment is
        ' skipped.
        For i = 0 To m_lower.Length - 2
          If (m_upper(i).Y <> m_lower(i).Y OrElse m_upper(i + 1).Y <> m_lower(i + 1).Y) Then
            G.DrawLine(pen, m_upper(i), m_upper(i + 1))
          End If
        Next
        pen.Dispose()
      End Sub

      ''' <summary>
      ''' Builds the band's outline: m_lower walked backwards, then m_upper forwards, then closed,
      ''' which gives a single polygon.
      ''' </summary>
      Private Function GetRegion() As Drawing2D.GraphicsPath
        Array.Reverse(m_lower)

        Dim path As New Drawing2D.GraphicsPath
        path.AddLines(m_lower)
        path.AddLines(m_upper)
        path.CloseFigure()

        ' Restores m_lower's forward order, which RenderRegion relies on when it draws that edge
        ' next.
        Array.Reverse(m_lower)
        Return path
      End Function

      Private m_lower() As PointF
      Private m_upper() As PointF
    End Class
  End Class

  Partial Public Class GH_ValueTracker
    Inherits GH_Param(Of GH_Number)

#Region "Ancestral Constructors"
    ''' <summary>
    ''' Sets the name, nickname, description, and the Display category with its Graphs subcategory.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Value Tracker", "Tracker", "Track a collection of numeric values over time", "Display", "Graphs"))
    End Sub

    ''' <summary>
    ''' Swaps in the resizable graph attributes.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ValueTrackerAttributes(Me)
    End Sub
#End Region

#Region "Ancestral Properties"
    ''' <summary>
    ''' Fixed type identifier stored with saved documents; it must stay unchanged for them to
    ''' restore trackers.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{615367B4-C9D0-4cb7-986C-CB861226136F}")
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ValueTracker_24x24
      End Get
    End Property

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Timed numbers"
      End Get
    End Property

    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
#End Region

#Region "Properties"
    ''' <summary>
    ''' Length of the visible window. It is also the grid step and the age at which samples are
    ''' pruned.
    ''' </summary>
    Public Property Period As Int32 ' Seconds
      Get
        Return m_period
      End Get
      Set(ByVal value As Int32)
        m_period = value
      End Set
    End Property
    ''' <summary>
    ''' Declared Friend so the attributes class can read it directly while rendering; the other
    ''' settings fields below are declared the same way.
    ''' </summary>
    Friend m_period As Int32 = 10

    Public Property UpdateFrequency As Int32 ' Milliseconds
      Get
        Return m_update
      End Get
      Set(ByVal value As Int32)
        m_update = value
      End Set
    End Property
    ''' <summary>
    ''' Passed to canvas.ScheduleRegen. The menu presents any value at or below zero as "No
    ''' updates".
    ''' </summary>
    Friend m_update As Int32 = 25

    Public Property Domain As Interval
      Get
        Return m_domain
      End Get
      Set(ByVal value As Interval)
        m_domain = value
      End Set
    End Property
    ''' <summary>
    ''' Used only when m_autodomain is False and the interval is valid.
    ''' </summary>
    Friend m_domain As New Interval(0.0, 1.0)

    Public Property AutoDomain As Boolean
      Get
        Return m_autodomain
      End Get
      Set(ByVal value As Boolean)
        m_autodomain = value
      End Set
    End Property
    Friend m_autodomain As Boolean = True

    Public Property GraphColour As Color
      Get
        Return m_graphcolour
      End Get
      Set(ByVal value As Color)
        m_graphcolour = value
      End Set
    End Property
    ''' <summary>
    ''' End colour of the envelope's gradient fill.
    ''' </summary>
    Friend m_graphcolour As Color = Color.FromArgb(255, 155, 0)
#End Region

#Region "Menu"
    ''' <summary>
    ''' Builds the Period, Update, Domain and Graph Colour entries. Each preset item carries its
    ''' value in Tag and is checked only on exact equality, so a value that matches no preset leaves
    ''' every item unchecked.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(menu As Windows.Forms.ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      Dim PeriodMenuItem As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Period")
      Dim item_1 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(PeriodMenuItem.DropDown, "1 second", AddressOf PeriodItemClicked, True, m_period = 1)
      Dim item_5 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(PeriodMenuItem.DropDown, "5 seconds", AddressOf PeriodItemClicked, True, m_period = 5)
      Dim item_10 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(PeriodMenuItem.DropDown, "10 seconds", AddressOf PeriodItemClicked, True, m_period = 10)
      Dim item_30 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(PeriodMenuItem.DropDown, "30 seconds", AddressOf PeriodItemClicked, True, m_period = 30)
      Dim item_60 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(PeriodMenuItem.DropDown, "1 minute", AddressOf PeriodItemClicked, True, m_period = 60)
      Dim item_120 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(PeriodMenuItem.DropDown, "2 minutes", AddressOf PeriodItemClicked, True, m_period = 120)
      Dim item_300 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(PeriodMenuItem.DropDown, "5 minutes", AddressOf PeriodItemClicked, True, m_period = 300)
      Dim item_600 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(PeriodMenuItem.DropDown, "10 minutes", AddressOf PeriodItemClicked, True, m_period = 600)
      Dim item_1800 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(PeriodMenuItem.DropDown, "30 minutes", AddressOf PeriodItemClicked, True, m_period = 1800)
      Dim item_3600 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(PeriodMenuItem.DropDown, "1 hour", AddressOf PeriodItemClicked, True, m_period = 3600)

      item_1.Tag = 1
      item_5.Tag = 5
      item_10.Tag = 10
      item_30.Tag = 30
      item_60.Tag = 60
      item_120.Tag = 120
      item_300.Tag = 300
      item_600.Tag = 600
      item_1800.Tag = 1800
      item_3600.Tag = 3600

      Dim UpdateMenuItem As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Update")
      ' Any value at or below zero checks this item.
      Dim u_000 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(UpdateMenuItem.DropDown, "No updates", AddressOf UpdateItemClicked, True, m_update <= 0)
      Dim u_010_000 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(UpdateMenuItem.DropDown, "Excruciating (10 s.)", AddressOf UpdateItemClicked, True, m_update = 10000)
      Dim u_001_000 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(UpdateMenuItem.DropDown, "Slow (1 s.)", AddressOf UpdateItemClicked, True, m_update = 1000)
      Dim u_000_100 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(UpdateMenuItem.DropDown, "Jagged (100 ms.)", AddressOf UpdateItemClicked, True, m_update = 100)
      Dim u_000_025 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(UpdateMenuItem.DropDown, "Smooth (25 ms.)", AddressOf UpdateItemClicked, True, m_update = 25)
      u_000.Tag = 0
      u_010_000.Tag = 10000
      u_001_000.Tag = 1000
      u_000_100.Tag = 100
      u_000_025.Tag = 25

      GH_DocumentObject.Menu_AppendSeparator(menu)
      Dim DomainMenuItem As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Domain")
      GH_DocumentObject.Menu_AppendItem(DomainMenuItem.DropDown, "Automatic Domain", AddressOf Me.AutoDomainClicked, True, m_autodomain)
      ' Text field seeded with the current domain. Its key and text handlers validate the typed
      ' interval and apply it.
      GH_DocumentObject.Menu_AppendTextItem(DomainMenuItem.DropDown, GH_Format.FormatInterval(m_domain), AddressOf Me.DomainKeyDown, AddressOf Me.DomainTextChanged, True)

      GH_DocumentObject.Menu_AppendColourPicker(GH_DocumentObject.Menu_AppendItem(menu, "Graph Colour").DropDown, m_graphcolour, AddressOf Me.ColourPickerChanged)

    End Sub

    ''' <summary>
    ''' If the sender or its Tag cannot be cast, the empty catch leaves the period unchanged. The
    ''' recording is not pruned here, only at the next data collection.
    ''' </summary>
    Private Sub PeriodItemClicked(sender As System.Object, e As System.EventArgs)
      Try
        Dim button As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Me.m_period = DirectCast(button.Tag, Int32)
        Instances.RedrawCanvas()
      Catch ex As Exception
      End Try
    End Sub

    ''' <summary>
    ''' Sets the redraw delay, which takes effect from the next render on.
    ''' </summary>
    Private Sub UpdateItemClicked(sender As System.Object, e As System.EventArgs)
      Try
        Dim button As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Me.m_update = DirectCast(button.Tag, Int32)
        Instances.RedrawCanvas()
      Catch ex As Exception
      End Try
    End Sub

    ''' <summary>
    ''' Flips automatic scaling and trims the recording; no redraw is requested.
    ''' </summary>
    Private Sub AutoDomainClicked(sender As Object, e As EventArgs)
      m_autodomain = Not m_autodomain
      CleanRecording()
    End Sub

    ''' <summary>
    ''' Enter accepts the text only when it parses, and then turns automatic mode off. The menu
    ''' closes on Enter, Escape or Cancel whether or not anything was applied.
    ''' </summary>
    Private Sub DomainKeyDown(sender As GH_MenuTextBox, e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Enter
          Dim dom As Interval
          If GH_Convert.ToInterval(sender.Text, dom, GH_Conversion.Both) Then
            m_domain = dom
            m_autodomain = False
          End If
          sender.CloseEntireMenuStructure()
        Case Keys.Escape, Keys.Cancel
          sender.CloseEntireMenuStructure()
      End Select
    End Sub
    ''' <summary>
    ''' Turns the text red while it is not a valid interval.
    ''' </summary>
    Private Sub DomainTextChanged(sender As GH_MenuTextBox, nText As String)
      Dim dom As Interval
      If GH_Convert.ToInterval(sender.Text, dom, GH_Conversion.Both) Then
        sender.TextBoxItem.ForeColor = SystemColors.WindowText
      Else
        sender.TextBoxItem.ForeColor = Color.Red
      End If
    End Sub

    ''' <summary>
    ''' The new colour is used from the next render on.
    ''' </summary>
    Private Sub ColourPickerChanged(sender As GH_ColourPicker, e As Base.GH_ColourPickerEventArgs)
      m_graphcolour = e.Colour
    End Sub

#End Region

#Region "Timeline"
    ''' <summary>
    ''' Samples in arrival order, with a running minimum and maximum over all non-NaN values. New
    ''' samples go to the end, and pruning removes them from the front.
    ''' </summary>
    Public Class VT_Recording

      Public Sub New()
        m_data = New List(Of VT_DataPoint)
        Me.ResetLimits()
      End Sub

      ''' <summary>
      ''' Each entry holds a tick time stamp and one value per tracked number.
      ''' </summary>
      Friend m_data As List(Of VT_DataPoint)

      ''' <summary>
      ''' Stamps the array with the current time and widens the limits without rescanning older
      ''' samples.
      ''' </summary>
      Public Sub Add(values() As Double)
        Dim entry As New VT_DataPoint
        entry.m_time = DateTime.Now.Ticks
        entry.m_data = values
        m_data.Add(entry)

        For i = 0 To values.Length - 1
          ' NaN entries mark null or invalid inputs and are left out of the limits.
          If Double.IsNaN(values(i)) Then Continue For
          m_min = Math.Min(m_min, values(i))
          m_max = Math.Max(m_max, values(i))
        Next
      End Sub

      Public ReadOnly Property Count As Int32
        Get
          Return m_data.Count
        End Get
      End Property

      Default Public ReadOnly Property Item(index As Int32) As VT_DataPoint
        Get
          Return m_data(index)
        End Get
      End Property

      ''' <summary>
      ''' Removing from the front may drop an extreme, so the limits are rebuilt from the samples
      ''' that remain. N must not exceed Count, or RemoveRange throws.
      ''' </summary>
      Public Sub RemoveOldestItems(N As Int32)
        m_data.RemoveRange(0, N)
        Me.ResetLimits()
      End Sub

      ''' <summary>
      ''' Starts from the most extreme sentinels so that any real value replaces them. If no non-NaN
      ''' value remains, the sentinels stay.
      ''' </summary>
      Private Sub ResetLimits()
        m_min = Double.MaxValue
        m_max = Double.MinValue

        For n = 0 To m_data.Count - 1
          For i = 0 To m_data(n).m_data.Length - 1
            If Double.IsNaN(m_data(n).m_data(i)) Then Continue For
            m_min = Math.Min(m_min, m_data(n).m_data(i))
            m_max = Math.Max(m_max, m_data(n).m_data(i))
          Next
        Next
      End Sub

      ''' <summary>
      ''' Returns zero for an empty recording. Otherwise it returns the smallest non-NaN value, or
      ''' Double.MaxValue when every value is NaN; MaximumValue mirrors this with Double.MinValue.
      ''' </summary>
      Public ReadOnly Property MinimumValue As Double
        Get
          If (m_data.Count = 0) Then Return 0.0
          Return m_min
        End Get
      End Property

      Public ReadOnly Property MaximumValue As Double
        Get
          If (m_data.Count = 0) Then Return 0.0
          Return m_max
        End Get
      End Property

      Private m_min As Double
      Private m_max As Double
    End Class

#End Region

#Region "GH_ValueTracker"
    ''' <summary>
    ''' Nothing before the first data collection.
    ''' </summary>
    Public ReadOnly Property Recording As VT_Recording
      Get
        Return m_recording
      End Get
    End Property
    Private m_recording As VT_Recording
#End Region

#Region "GH_Param<GH_Number>"

    ''' <summary>
    ''' Finds the first sample still inside the window and removes all but the last of the samples
    ''' before it. Example: if that sample is at index 6, five are removed and the old index 5
    ''' becomes index 0. If every sample is older than the cutoff, none is found and nothing is
    ''' removed.
    ''' </summary>
    Public Sub CleanRecording()
      If (m_recording Is Nothing) Then Return
      Dim cutoff As Long = DateTime.Now.Ticks - (m_period * TimeSpan.TicksPerSecond)

      For n = 0 To m_recording.Count - 1
        If (m_recording(n).m_time >= cutoff) Then
          Dim N0 As Int32 = n - 1 ' keep a few datapoints outside the visible range.
          ' Trimming happens only when at least three samples would be removed, so up to three
          ' stale samples may linger before the recording shrinks.
          If (N0 <= 2) Then Exit For

          m_recording.RemoveOldestItems(N0)
          Return
        End If
      Next
    End Sub

    ''' <summary>
    ''' Runs after data collection and adds one new sample holding every item of every branch, in
    ''' tree order.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      Dim valid As New List(Of Double)(1000)

      For Each branch As List(Of GH_Number) In m_data.Branches

        For Each item As GH_Number In branch
          ' Nulls and invalid numbers become NaN rather than being skipped, so each value keeps
          ' its slot.
          If (item Is Nothing) Then valid.Add(Double.NaN) : Continue For
          If (item.IsValid) Then valid.Add(item.Value) : Continue For
          valid.Add(Double.NaN)
        Next
      Next

      ' An empty recording, or one whose samples hold a different number of values, is dropped and
      ' restarted, so all samples share one length. Example: adding a fourth input to a
      ' three-value stream clears the history.
      If (Not (m_recording Is Nothing)) Then
        If m_recording.Count = 0 Then
          m_recording = Nothing
        Else
          If (m_recording(0).m_data.Length <> valid.Count) Then
            m_recording = Nothing
          End If
        End If
      End If

      If (m_recording Is Nothing) Then m_recording = New VT_Recording

      Me.m_recording.Add(valid.ToArray())
      ' Trims right after appending, so the stored samples follow the current period.
      Me.CleanRecording()
    End Sub

    ''' <summary>
    ''' Writes the tracker settings first under their own keys, storing the domain as two indexed
    ''' entries of one key; the base parameter then writes its data.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean

      writer.SetInt32("TrackerPeriod", m_period)
      writer.SetInt32("TrackerUpdate", m_update)
      writer.SetBoolean("TrackerAutoDomain", m_autodomain)
      writer.SetDouble("TrackerDomain", 0, m_domain.T0)
      writer.SetDouble("TrackerDomain", 1, m_domain.T1)
      writer.SetDrawingColor("TrackerColour", m_graphcolour)

      Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' Each setting gets a default before its TryGet call, so a key missing from the file leaves
    ''' that default.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean

      m_period = 10 : reader.TryGetInt32("TrackerPeriod", m_period)
      ' Without a stored update key the interval is 0, the "No updates" setting, not the field's
      ' default of 25.
      m_update = 0 : reader.TryGetInt32("TrackerUpdate", m_update)
      m_autodomain = True : reader.TryGetBoolean("TrackerAutoDomain", m_autodomain)
      Dim a As Double = 0
      Dim b As Double = 1
      reader.TryGetDouble("TrackerDomain", 0, a)
      reader.TryGetDouble("TrackerDomain", 1, b)
      m_domain = New Interval(a, b)
      m_graphcolour = Color.FromArgb(255, 155, 0) : reader.TryGetDrawingColor("TrackerColour", m_graphcolour)

      Return MyBase.Read(reader)
    End Function
#End Region

  End Class
End Namespace
