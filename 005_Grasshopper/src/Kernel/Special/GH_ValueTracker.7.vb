' Records the numbers arriving at a floating Grasshopper parameter as time-stamped samples and
' draws them on the canvas as a live, scrolling graph. Each time volatile data is collected, the
' parameter flattens all branches into one array, appends it to a VT_Recording and prunes samples
' older than the chosen period. On each render the attributes class reads that recording. It maps
' sample times onto the horizontal axis and values onto the vertical domain, then draws an
' envelope, one line per value and a timeline. Last, it schedules the next redraw after the update
' interval, so the graph keeps moving even when no new data arrives.
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry


Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Canvas display for the tracker: a resizable capsule whose inner rectangle holds the graph. It
  ''' keeps no data of its own apart from the cached capsule, and reads the recording and settings
  ''' from its owner at render time.
  ''' </summary>
  Public Class GH_ValueTrackerAttributes
#Region "Initialisation"
    Inherits GH_ResizableAttributes(Of GH_ValueTracker)
    Public Sub New(ByVal owner As GH_ValueTracker)
      MyBase.New(owner)

      ' Starting size of 200 by 100 pixels. Layout only moves the box to the pivot and grows it to
      ' the minimum, so a size the user sets by resizing is kept.
      Bounds = New Rectangle(0, 0, 200, 100)
    End Sub
#End Region
    ''' <summary>
    ''' Layout clamps each dimension separately, so a 60 by 200 box becomes 100 by 200.
    ''' </summary>
    Protected Overrides ReadOnly Property MinimumSize As Size
      Get
        Return New Size(100, 50)
      End Get
    End Property

#Region "Layout"
    ''' <summary>
    ''' The 6 pixel resize margin matches the 6 pixel inset used for the graph panel in Render.
    ''' </summary>
    Protected Overrides ReadOnly Property SizingBorders As Padding
      Get
        Return New Padding(6)
      End Get
    End Property
    ''' <summary>
    ''' Keeps the current size, snaps the location to the pivot, and increases width or height to
    ''' the minimum when needed; it never shrinks the box.
    ''' </summary>
    Protected Overrides Sub Layout()
      Dim rec0 As RectangleF = GH_Convert.ToRectangle(Bounds)
      rec0.Location = Pivot

      'Enforce minimum size.
      If (rec0.Width < MinimumSize.Width) Then rec0.Width = MinimumSize.Width
      If (rec0.Height < MinimumSize.Height) Then rec0.Height = MinimumSize.Height

      Bounds = rec0
    End Sub
    ''' <summary>
    ''' Dropping the capsule here forces PrepareForRender to rebuild it with the new bounds and the
    ''' current message level.
    ''' </summary>
    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()

      If Not m_object_box Is Nothing Then
        m_object_box.Dispose()
        m_object_box = Nothing
      End If
    End Sub
#End Region

#Region "Rendering"
    ''' <summary>
    ''' Cached capsule shape. Nothing means it must be rebuilt, and Render skips the object body
    ''' while it is Nothing.
    ''' </summary>
    Private m_object_box As GH_Capsule

    ''' <summary>
    ''' Builds the capsule only when none is cached. The error palette is therefore chosen at build
    ''' time, and a change of message level shows only after the next layout expiry.
    ''' </summary>
    Protected Overrides Sub PrepareForRender(ByVal canvas As GH_Canvas)
      'Set up the object box if necessary.
      If m_object_box Is Nothing Then
        If (Owner.RuntimeMessageLevel = GH_RuntimeMessageLevel.Error) Then
          m_object_box = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Error, 5, 16)
        Else
          m_object_box = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Hidden, 5, 16)
        End If
        ' Grips sit at the heights of the standard input and output grip points, so wires attach
        ' at the capsule sides.
        m_object_box.AddInputGrip(InputGrip.Y)
        m_object_box.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub

    ''' <summary>
    ''' Incoming wires are drawn in the wire channel and the body in the objects channel; any other
    ''' channel draws nothing.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)

      If (channel = GH_CanvasChannel.Wires) Then
        If (Owner.SourceCount > 0) Then
          RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)
        End If
      End If

      If (channel = GH_CanvasChannel.Objects) Then
        Dim vis As Boolean
        ' Visibility test on the bounds with a margin of 10, so boxes at the edge of the view
        ' still draw.
        vis = canvas.Viewport.IsVisible(Bounds, 10)
        If (vis AndAlso Not (m_object_box Is Nothing)) Then
          m_object_box.Render(graphics, Selected, Owner.Locked, True)

          Dim r As Rectangle = GH_Convert.ToRectangle(Bounds)
          ' The graph panel is the bounds shrunk by 6 pixels on each side; all graph and timeline
          ' coordinates are placed in this rectangle.
          r.Inflate(-6, -6)

          ' A locked tracker shows a grey panel with the locked icon and no graph. It also
          ' schedules no further redraw, so its display stops moving.
          If (Owner.Locked) Then
            graphics.FillRectangle(Brushes.LightGray, r)
            m_object_box.RenderEngine.RenderIcon(graphics, Owner.Icon_24x24_Locked, 0, 0)
            GH_GraphicsUtil.ShadowRectangle(graphics, r, 10, 50)
            graphics.DrawRectangle(Pens.Black, r)
          Else
            graphics.FillRectangle(Brushes.White, r)
            ' Any exception from graph or timeline drawing, including a division by a zero Period,
            ' is caught here. That frame then shows a yellow and black hatch instead of the graph.
            Try
              RenderGraphs(graphics, r)
              RenderTimeLine(graphics, r)
            Catch ex As Exception
              Dim hatch As New Drawing2D.HatchBrush(Drawing2D.HatchStyle.WideUpwardDiagonal, Color.Yellow, Color.Black)
              graphics.FillRectangle(hatch, r)
              hatch.Dispose()
            End Try
            GH_GraphicsUtil.ShadowRectangle(graphics, r, 10, 50)
            graphics.DrawRectangle(Pens.Black, r)
            ' Requests another canvas regeneration after Owner.m_update. Every unlocked render
            ' calls this again, which is what keeps the graph scrolling.
            canvas.ScheduleRegen(Owner.m_update)
          End If

        End If

      End If
    End Sub

    ''' <summary>
    ''' One polyline per tracked value, with one point per sample plus one trailing point.
    ''' </summary>
    Private Class GraphPath
      Public m_data() As PointF
      Public Sub New(ByVal size As Integer)
        ReDim m_data(size - 1)
      End Sub
    End Class
    ''' <summary>
    ''' Vertical envelope of all graphs: for each point index it keeps the smallest and the largest
    ''' pixel Y over every graph. Screen Y grows downward, so m_lower traces the highest values and
    ''' m_upper the lowest.
    ''' </summary>
    Private Class GraphEdges
      Public m_lower() As PointF
      Public m_upper() As PointF

      ''' <summary>
      ''' With fewer than two graphs both arrays stay Nothing and RenderRegion draws nothing. All
      ''' graphs must have the same point count, which RenderGraphs guarantees.
      ''' </summary>
      Public Sub New(ByVal graphs() As GraphPath)
        If graphs Is Nothing Then Exit Sub
        If graphs.Length < 2 Then Exit Sub
        ' The clones carry over the first graph's X coordinates, which all graphs share; only Y is
        ' replaced below. Example: Y values of 40, 55 and 30 at one index give m_lower 30 and
        ' m_upper 55.
        m_lower = CType(graphs(0).m_data.Clone, PointF())
        m_upper = CType(graphs(0).m_data.Clone, PointF())
        For i As Integer = 0 To m_lower.Length - 1
          Dim yDn As Single = m_lower(i).Y
          Dim yUp As Single = m_upper(i).Y
          For j As Integer = 1 To graphs.Length - 1
            yDn = Math.Min(yDn, graphs(j).m_data(i).Y)
            yUp = Math.Max(yUp, graphs(j).m_data(i).Y)
          Next
          m_lower(i).Y = yDn
          m_upper(i).Y = yUp
        Next
      End Sub

      ''' <summary>
      ''' Fills the band between the two edges with a horizontal gradient that runs from a faint
      ''' grey blended with col to col itself. It then outlines the band with a 2.5 pixel black pen
      ''' that has round joins and caps.
      ''' </summary>
      Public Sub RenderRegion(ByVal G As Graphics, ByVal rec As Rectangle, ByVal col As Color)
        If m_lower Is Nothing Then Exit Sub
        If m_upper Is Nothing Then Exit Sub
        Dim path As Drawing2D.GraphicsPath = GetRegion()
        If Not (path Is Nothing) Then
          Dim fillColour As Color = GH_GraphicsUtil.BlendColour(Color.FromArgb(50, 150, 150, 150), col, 0.25)
          Dim fillBrush As New Drawing2D.LinearGradientBrush(rec, fillColour, col, Drawing2D.LinearGradientMode.Horizontal)
          ' Beyond rec the gradient is mirrored rather than restarted.
          fillBrush.WrapMode = Drawing2D.WrapMode.TileFlipXY
          G.FillPath(fillBrush, path)
          fillBrush.Dispose()
          path.Dispose()
        End If

        Dim edgePen As New Pen(Color.Black, 2.5F)
        edgePen.LineJoin = Drawing2D.LineJoin.Round
        edgePen.StartCap = Drawing2D.LineCap.Round
        edgePen.EndCap = Drawing2D.LineCap.Round
        ' The m_lower edge is drawn in full.
        G.DrawLines(edgePen, m_lower)
        ' Upper-edge segments are skipped where the band has zero height at both ends, meaning
        ' every graph has the same Y there, so the outline is not drawn twice over the lower edge.
        For i As Integer = 0 To m_lower.Length - 2
          If m_upper(i).Y = m_lower(i).Y AndAlso m_upper(i + 1).Y = m_lower(i + 1).Y Then Continue For
          G.DrawLine(edgePen, m_upper(i), m_upper(i + 1))
        Next
        edgePen.Dispose()
      End Sub
      ''' <summary>
      ''' Builds the closed band outline: it walks the lower edge backwards from the last point to
      ''' the first, then the upper edge forwards, then closes the figure back to the start.
      ''' </summary>
      Private Function GetRegion() As Drawing2D.GraphicsPath
        Array.Reverse(m_lower)
        Dim G As New Drawing2D.GraphicsPath
        G.AddLines(m_lower)
        G.AddLines(m_upper)
        G.CloseFigure()
        ' Restores m_lower to forward order, because RenderRegion draws that edge right after
        ' calling this function.
        Array.Reverse(m_lower)
        Return G
      End Function

    End Class


    ''' <summary>
    ''' Turns the recording into pixel polylines inside rec and draws the envelope and the lines.
    ''' With no recording, or an empty one, it returns and the panel stays white.
    ''' </summary>
    Private Sub RenderGraphs(ByVal G As Graphics, ByVal rec As Rectangle)
      Dim bestRange As New Interval

      If (Owner.Recording Is Nothing OrElse Owner.Recording.Count = 0) Then Exit Sub

      'Establish domain.
      If Owner.m_autodomain OrElse Not (Owner.m_domain.IsValid) Then
        bestRange.T0 = Owner.Recording.MinimumValue
        bestRange.T1 = Owner.Recording.MaximumValue
      Else
        bestRange.T0 = Owner.m_domain.Min
        bestRange.T1 = Owner.m_domain.Max
      End If
      ' An empty or inverted range becomes a range 2 units wide around its midpoint, which avoids
      ' dividing by zero below. Example: if every value is 3, the range is 2 to 4 and the line
      ' sits at mid height.
      If bestRange.T0 >= bestRange.T1 Then
        Dim mid As Double = 0.5 * (bestRange.T0 + bestRange.T1)
        bestRange.T0 = mid - 1
        bestRange.T1 = mid + 1
      End If
      ' Scale factor that maps T0 to rec.Bottom and T1 to rec.Top. Values outside the domain land
      ' outside rec and are clipped.
      Dim bestScale As Double = 1 / (bestRange.T1 - bestRange.T0)

      ' The visible window is the last Period seconds up to now, measured in DateTime ticks
      ' (10,000,000 per second).
      Dim timeNow As Long = DateTime.Now.Ticks
      Dim timeThen As Long = timeNow - Owner.Period * TimeSpan.TicksPerSecond

      Dim N As Integer = Owner.Recording.Count
      ' The number of values is read from the first sample. OnVolatileDataCollected discards the
      ' recording whenever that count changes, so every sample has M values.
      Dim M As Integer = Owner.Recording.Item(0).m_data.Length
      Dim graphs(M - 1) As GraphPath
      For i As Integer = 0 To M - 1
        graphs(i) = New GraphPath(N + 1)
      Next

      For j As Integer = 0 To N - 1
        Dim pt As GH_ValueTracker.VT_DataPoint = Owner.Recording(j)
        ' Example with Period 10: a sample taken 2.5 s ago gives relTime 0.75, so X = Left + 0.75
        ' × Width. Samples older than the window get a negative relTime and fall left of rec,
        ' where the clip hides them.
        Dim relTime As Double = CDbl(pt.m_time - timeThen) / CDbl(timeNow - timeThen)
        Dim globX As Single = CType(rec.Left + relTime * rec.Width, Single)
        For i As Integer = 0 To M - 1
          ' Example with domain 0 to 10 and a height of 80: the value 2.5 gives relVal 0.25, so Y
          ' = Bottom − 20.
          Dim relVal As Double = (pt.m_data(i) - bestRange.T0) * bestScale
          Dim globY As Single = CType(rec.Bottom - relVal * rec.Height, Single)
          graphs(i).m_data(j).X = globX
          graphs(i).m_data(j).Y = globY
        Next
      Next
      ' An extra point 5 pixels past the right edge repeats the latest Y, so each line runs flat
      ' from its last sample to the edge instead of stopping short.
      For i As Integer = 0 To M - 1
        graphs(i).m_data(N).X = CType(rec.Right + 5, Single)
        graphs(i).m_data(N).Y = graphs(i).m_data(N - 1).Y
      Next

      ' Clipping to rec keeps the envelope and the lines, including the points past either edge,
      ' inside the white panel.
      G.SetClip(rec)

      Dim gEdges As New GraphEdges(graphs)
      gEdges.RenderRegion(G, rec, Owner.m_graphcolour)

      ' The alpha of the black line pen comes from GH_GraphicsUtil.BlendInteger, based on the
      ' number of graphs.
      Dim bc As Color = Color.FromArgb(GH_GraphicsUtil.BlendInteger(1, 10, 200, 50, graphs.Length), Color.Black)
      Dim wc As Single = 1.0!
      Dim graphPen As New Pen(bc, wc)
      graphPen.LineJoin = Drawing2D.LineJoin.Round
      For i As Integer = 0 To M - 1
        G.DrawLines(graphPen, graphs(i).m_data)
      Next

      G.ResetClip()

      graphPen.Dispose()
    End Sub

    ''' <summary>
    ''' Draws a dark red marker at the most recent multiple of Period counted from the start of the
    ''' current hour. Around it, it adds up to nine faint ticks at tenths of a period on each side
    ''' while they stay inside rec, plus a balloon showing the marker's time.
    ''' </summary>
    Private Sub RenderTimeLine(ByVal G As Graphics, ByVal rec As Rectangle)
      Dim timeNow As DateTime = DateTime.Now
      Dim rTicks As Long = timeNow.Ticks
      Dim rTimeThen As Long = rTicks - Owner.Period * TimeSpan.TicksPerSecond

      ' The grid is anchored to the top of the current hour, so marker positions follow the clock
      ' rather than the moment recording began.
      Dim ptime As New DateTime(timeNow.Year, timeNow.Month, timeNow.Day, timeNow.Hour, 0, 0)
      Dim rTicksZero As Long = ptime.Ticks
      Dim rTicksStep As Long = Owner.Period * TimeSpan.TicksPerSecond
      ' Integer division counts the whole periods since that hour. Example: with Period 10 at
      ' 14:07:23.4, 443.4 s have elapsed, giving 44 periods and a marker at 14:07:20.
      Dim rTicksLatest As Long = (rTicks - rTicksZero) \ rTicksStep
      Dim rticks0 As Long = rTicksZero + rTicksLatest * rTicksStep

      ' Continuing the example, the window runs from 14:07:13.4 to 14:07:23.4, so the marker is
      ' drawn at 66% of the width.
      Dim xLatest As Integer = MapOntoTimeLine(rTimeThen, rTicks, rticks0, rec)
      G.DrawLine(Pens.DarkRed, xLatest, rec.Top, xLatest, rec.Bottom)

      Dim minorPen As New Pen(Color.FromArgb(30, Color.Black), 1.0!)
      ' In the example, the forward ticks fall at 76%, 86% and 96%, and the loop stops at the
      ' first tick that reaches the right edge (106%).
      For i As Integer = 1 To 9
        Dim rtickI As Long = rticks0 + Convert.ToInt64(0.1 * i * rTicksStep)
        Dim xPosF As Single = MapOntoTimeLineSmooth(rTimeThen, rTicks, rtickI, rec)
        If xPosF >= rec.Right Then Exit For
        G.DrawLine(minorPen, xPosF, rec.Top, xPosF, rec.Bottom)
      Next
      ' The backward ticks fall at 56% down to 6%, and the loop stops at −4%, the first tick at or
      ' past the left edge.
      For i As Integer = -1 To -9 Step -1
        Dim rtickI As Long = rticks0 + Convert.ToInt64(0.1 * i * rTicksStep)
        Dim xPosF As Single = MapOntoTimeLineSmooth(rTimeThen, rTicks, rtickI, rec)
        If xPosF <= rec.Left Then Exit For
        G.DrawLine(minorPen, xPosF, rec.Top, xPosF, rec.Bottom)
      Next
      minorPen.Dispose()

      ' The label shows the marker's clock time at the foot of the red line, with rec passed as
      ' the bounding area.
      GH_GraphicsUtil.RenderBalloonTag(G, New DateTime(rticks0).ToLongTimeString, New PointF(xLatest, rec.Bottom), rec)
    End Sub
    ''' <summary>
    ''' Linear map from tick time to a whole pixel column, rounded down. Times outside t0 to t1 map
    ''' outside the rectangle.
    ''' </summary>
    Private Function MapOntoTimeLine(ByVal t0 As Long, ByVal t1 As Long, ByVal t As Long, ByVal timeline As Rectangle) As Integer
      Dim r As Double = CDbl(t - t0) / CDbl(t1 - t0)
      Return timeline.X + Convert.ToInt32(Math.Floor(r * timeline.Width))
    End Function
    ''' <summary>
    ''' Same mapping without rounding, so the faint ticks can sit at sub-pixel positions.
    ''' </summary>
    Private Function MapOntoTimeLineSmooth(ByVal t0 As Long, ByVal t1 As Long, ByVal t As Long, ByVal timeline As Rectangle) As Single
      Dim r As Double = CDbl(t - t0) / CDbl(t1 - t0)
      Return timeline.X + Convert.ToSingle(r * timeline.Width)
    End Function
#End Region
  End Class
  Partial Public Class GH_ValueTracker
#Region "Initialisation"
    Inherits GH_Param(Of GH_Number)
    ''' <summary>
    ''' Registers the name, nickname, description, and the Display category with its Graphs
    ''' subcategory.
    ''' </summary>
    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Value Tracker", "Tracker", "Track a collection of numeric values over time", "Display", "Graphs"))
    End Sub
#End Region

    ''' <summary>
    ''' Orange default for the band colour; Read restores the same default when a file stores no
    ''' colour.
    ''' </summary>
    Public m_graphcolour As Color = Color.FromArgb(255, 155, 0)
    Public m_autodomain As Boolean = True
    ''' <summary>
    ''' User domain, used only when m_autodomain is False and the interval is valid.
    ''' </summary>
    Public m_domain As New Interval(0, 1)
    ''' <summary>
    ''' Length of the visible window in seconds. It is also the step between timeline markers and
    ''' the age limit for pruning.
    ''' </summary>
    Public m_period As Integer = 10
    ''' <summary>
    ''' Delay passed to canvas.ScheduleRegen after each unlocked render; the menu labels its choices
    ''' in milliseconds.
    ''' </summary>
    Public m_update As Integer = 25

#Region "Input/Output"
    ''' <summary>
    ''' Replaces the default attributes so the canvas uses the resizable graph display.
    ''' </summary>
    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_ValueTrackerAttributes(Me)
    End Sub
    ''' <summary>
    ''' Fixed identifier for this object type; saved documents need it unchanged to restore
    ''' trackers.
    ''' </summary>
    Public Overrides ReadOnly Property ComponentGuid As Guid
      Get
        Return New Guid("{615367B4-C9D0-4cb7-986C-CB861226136F}")
      End Get
    End Property
    Protected Overrides ReadOnly Property Icon As Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_ValueTracker_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Kind As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property
    Public Overrides ReadOnly Property TypeName As String
      Get
        Return "Timed numbers"
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure As GH_Exposure
      Get
        Return GH_Exposure.secondary Or GH_Exposure.dropdown
      End Get
    End Property
#End Region
#Region "Interaction"
    ''' <summary>
    ''' Setting Period neither prunes nor redraws; samples older than the new window are removed at
    ''' the next CleanRecording call.
    ''' </summary>
    Public Property Period As Integer
      Get
        Return m_period
      End Get
      Set(ByVal value As Integer)
        m_period = value
      End Set
    End Property
    Public Property UpdateFrequency As Integer
      Get
        Return m_update
      End Get
      Set(ByVal value As Integer)
        m_update = value
      End Set
    End Property
    Public Property Domain As Interval
      Get
        Return m_domain
      End Get
      Set(ByVal value As Interval)
        m_domain = value
      End Set
    End Property
    Public Property AutoDomain As Boolean
      Get
        Return m_autodomain
      End Get
      Set(value As Boolean)
        m_autodomain = value
      End Set
    End Property
    Public Property GraphColour As Color
      Get
        Return m_graphcolour
      End Get
      Set(value As Color)
        m_graphcolour = value
      End Set
    End Property

    ''' <summary>
    ''' Adds Period and Update submenus of preset values, a Domain submenu with an automatic toggle
    ''' and an editable interval, and a colour picker. Each preset keeps its value in Tag and is
    ''' checked only on exact equality, so a value set through the properties that matches no preset
    ''' shows no check.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      MyBase.AppendAdditionalMenuItems(menu)

      Dim perdHost As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Period")

      Dim per01 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(perdHost.DropDown, "1 second", AddressOf PeriodItemClicked, True, m_period = 1)
      Dim per05 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(perdHost.DropDown, "5 seconds", AddressOf PeriodItemClicked, True, m_period = 5)
      Dim per10 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(perdHost.DropDown, "10 seconds", AddressOf PeriodItemClicked, True, m_period = 10)
      Dim per30 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(perdHost.DropDown, "30 seconds", AddressOf PeriodItemClicked, True, m_period = 30)
      Dim per60 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(perdHost.DropDown, "1 minute", AddressOf PeriodItemClicked, True, m_period = 60)
      Dim per120 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(perdHost.DropDown, "2 minutes", AddressOf PeriodItemClicked, True, m_period = 120)
      Dim per300 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(perdHost.DropDown, "5 minutes", AddressOf PeriodItemClicked, True, m_period = 300)
      Dim per600 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(perdHost.DropDown, "10 minutes", AddressOf PeriodItemClicked, True, m_period = 600)
      Dim per1800 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(perdHost.DropDown, "30 minutes", AddressOf PeriodItemClicked, True, m_period = 1800)
      Dim per3600 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(perdHost.DropDown, "1 hour", AddressOf PeriodItemClicked, True, m_period = 3600)

      per01.Tag = 1
      per05.Tag = 5
      per10.Tag = 10
      per30.Tag = 30
      per60.Tag = 60
      per120.Tag = 120
      per300.Tag = 300
      per600.Tag = 600
      per1800.Tag = 1800
      per3600.Tag = 3600

      Dim updtHost As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Update")

      ' "No updates" is checked for any value of zero or below.
      Dim upd0 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(updtHost.DropDown, "No updates", AddressOf UpdateItemClicked, True, m_update <= 0)
      Dim upd1 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(updtHost.DropDown, "Excruciating (10 s.)", AddressOf UpdateItemClicked, True, m_update = 10000)
      Dim upd2 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(updtHost.DropDown, "Slow (1 s.)", AddressOf UpdateItemClicked, True, m_update = 1000)
      Dim upd3 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(updtHost.DropDown, "Jagged (100 ms.)", AddressOf UpdateItemClicked, True, m_update = 100)
      Dim upd4 As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(updtHost.DropDown, "Smooth (25 ms.)", AddressOf UpdateItemClicked, True, m_update = 25)

      upd0.Tag = 0
      upd1.Tag = 10000
      upd2.Tag = 1000
      upd3.Tag = 100
      upd4.Tag = 25

      GH_DocumentObject.Menu_AppendSeparator(menu)

      Dim domtHost As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, "Domain")
      GH_DocumentObject.Menu_AppendItem(domtHost.DropDown, "Automatic Domain", AddressOf AutoDomainClicked, True, m_autodomain)
      ' The text box starts with the current domain, even while automatic mode is on.
      GH_DocumentObject.Menu_AppendTextItem(domtHost.DropDown, GH_Format.FormatInterval(m_domain), AddressOf DomainKeyDown, AddressOf DomainTextChanged, True)

      GH_DocumentObject.Menu_AppendColourPicker(Menu_AppendItem(menu, "Graph Colour").DropDown, Me.m_graphcolour, New GH_DocumentObject.ColourEventHandler(AddressOf Me.ColourPickerChanged))
    End Sub
    ''' <summary>
    ''' Reads the preset from the clicked item's Tag and redraws. Any failure is swallowed and
    ''' leaves m_period unchanged.
    ''' </summary>
    Private Sub PeriodItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      Try
        Dim menuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Me.m_period = DirectCast(menuItem.Tag, Integer)
        Instances.RedrawCanvas()
      Catch ex As Exception

      End Try
    End Sub
    ''' <summary>
    ''' Same handling for the update interval. The new delay takes effect the next time Render
    ''' schedules a regeneration.
    ''' </summary>
    Private Sub UpdateItemClicked(ByVal sender As Object, ByVal e As EventArgs)
      Try
        Dim menuItem As ToolStripMenuItem = CType(sender, ToolStripMenuItem)
        Me.m_update = DirectCast(menuItem.Tag, Integer)
        Instances.RedrawCanvas()
      Catch ex As Exception

      End Try
    End Sub
    ''' <summary>
    ''' Toggles automatic scaling and prunes the recording; no redraw is requested here.
    ''' </summary>
    Private Sub AutoDomainClicked(ByVal sender As Object, ByVal e As EventArgs)
      Me.m_autodomain = Not Me.m_autodomain
      Me.CleanRecording()
    End Sub
    ''' <summary>
    ''' Enter applies the typed interval only if it parses, and then switches automatic mode off.
    ''' Enter, Escape and Cancel all close the menu, so an unparsable entry is dropped without any
    ''' change.
    ''' </summary>
    Private Sub DomainKeyDown(ByVal sender As GH_MenuTextBox, ByVal e As KeyEventArgs)
      Select Case e.KeyCode
        Case Keys.Return
          Dim iv As Interval
          If GH_Convert.ToInterval(sender.Text, iv, GH_Conversion.Both) Then
            Me.m_domain = iv
            Me.m_autodomain = False
          End If
          sender.CloseEntireMenuStructure()
        Case Keys.Escape, Keys.Cancel
          sender.CloseEntireMenuStructure()
      End Select
    End Sub
    ''' <summary>
    ''' Live validation: the text turns red while it cannot be parsed as an interval, and returns to
    ''' the normal window text colour once it can.
    ''' </summary>
    Private Sub DomainTextChanged(ByVal sender As GH_MenuTextBox, ByVal nText As String)
      Dim iv As Interval
      If GH_Convert.ToInterval(sender.Text, iv, GH_Conversion.Both) Then
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = SystemColors.WindowText
      Else
        CType(sender.TextBoxItem, ToolStripControlHost).ForeColor = Color.Red
      End If
    End Sub
    ''' <summary>
    ''' The new colour is used from the next render on.
    ''' </summary>
    Private Sub ColourPickerChanged(ByVal sender As GH_ColourPicker, ByVal e As GH_ColourPickerEventArgs)
      Me.m_graphcolour = e.Colour
    End Sub
#End Region

#Region "Recording"
    ''' <summary>
    ''' Nothing until the first data collection; it is replaced whenever the value count changes.
    ''' </summary>
    Private m_recording As VT_Recording
    Public ReadOnly Property Recording As VT_Recording
      Get
        Return m_recording
      End Get
    End Property
    ''' <summary>
    ''' Drops samples older than now minus Period, but keeps the one just before the cutoff so the
    ''' line still enters from the left edge. If every sample is older than the cutoff, no index is
    ''' found and nothing is removed.
    ''' </summary>
    Public Sub CleanRecording()
      If Not (m_recording Is Nothing) Then
        Dim sampleTime As Long = (DateTime.Now.Ticks - m_period * TimeSpan.TicksPerSecond)
        For s As Integer = 0 To m_recording.Count - 1
          If m_recording.Item(s).m_time >= sampleTime Then
            ' Example: if the first sample in the window is at index 5, four samples are removed
            ' and the old index 4 becomes index 0.
            Dim L As Integer = s - 1
            ' Pruning waits until at least four stale samples exist, so up to three extra stale
            ' samples can linger.
            If L <= 2 Then Exit For

            m_recording.RemoveOldestItems(L)
            Exit For
          End If
        Next
      End If
    End Sub

    ''' <summary>
    ''' Runs after the parameter has collected its data. It flattens every branch in order into one
    ''' value array, turning null or invalid items into NaN so that each value keeps its position,
    ''' and appends the array as a new sample.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      Dim values As New List(Of Double)(1000)
      For Each branch As List(Of GH_Number) In m_data.Branches
        For Each item As GH_Number In branch
          If (item Is Nothing) Then
            values.Add(Double.NaN)
          ElseIf (item.IsValid) Then
            values.Add(item.Value)
          Else
            values.Add(Double.NaN)
          End If
        Next
      Next

      ' A recording that is empty or whose sample width differs from the new value count is
      ' discarded and restarted, which keeps every sample the same length as RenderGraphs
      ' requires. Example: going from 3 inputs to 4 clears the history.
      If Not (m_recording Is Nothing) Then
        If (m_recording.Count = 0) Then
          m_recording = Nothing
        ElseIf (m_recording.Item(0).m_data.Length <> values.Count) Then
          m_recording = Nothing
        End If
      End If

      If (m_recording Is Nothing) Then m_recording = New VT_Recording
      m_recording.Add(values.ToArray)

      ' Prunes after each append, so the recording holds the current window plus the few samples
      ' kept just before it.
      CleanRecording()
    End Sub
#End Region

#Region "Serialisation"
    ''' <summary>
    ''' Stores the display settings under tracker keys before the base parameter data. The two ends
    ''' of the domain are stored as entries 0 and 1 of one key.
    ''' </summary>
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetInt32("TrackerPeriod", m_period)
      writer.SetInt32("TrackerUpdate", m_update)
      writer.SetBoolean("TrackerAutoDomain", m_autodomain)
      writer.SetDouble("TrackerDomain", 0, m_domain.T0)
      writer.SetDouble("TrackerDomain", 1, m_domain.T1)
      writer.SetDrawingColor("TrackerColour", m_graphcolour)
      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Each field gets a default first and is overwritten only when its key exists, so files
    ''' without these keys still load.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      m_period = 10
      reader.TryGetInt32("TrackerPeriod", m_period)
      ' A missing update key leaves 0, which the menu shows as "No updates", not the field default
      ' of 25.
      m_update = 0
      reader.TryGetInt32("TrackerUpdate", m_update)
      m_autodomain = True
      reader.TryGetBoolean("TrackerAutoDomain", m_autodomain)
      Dim t0, t1 As Double
      t0 = 0.0
      t1 = 1.0
      reader.TryGetDouble("TrackerDomain", 0, t0)
      reader.TryGetDouble("TrackerDomain", 1, t1)
      m_domain = New Interval(t0, t1)
      m_graphcolour = Color.FromArgb(255, 155, 0)
      reader.TryGetDrawingColor("TrackerColour", m_graphcolour)
      Return MyBase.Read(reader)
    End Function
#End Region


    ''' <summary>
    ''' Time-ordered list of samples with running value limits for automatic scaling. Samples are
    ''' appended at the end and removed only from the front.
    ''' </summary>
    Public Class VT_Recording
#Region "Data"
      ''' <summary>
      ''' Limits over all stored values. They start from extreme sentinels so that the first value
      ''' replaces both.
      ''' </summary>
      Private m_min As Double
      Private m_max As Double
      ''' <summary>
      ''' Returns 0 for an empty recording instead of the sentinel; MaximumValue does the same.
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
      Public m_data As New List(Of VT_DataPoint)

      Public Sub New()
        Me.ResetLimits()
      End Sub
      ''' <summary>
      ''' Stamps the sample with the current time, keeps the given array, and widens the limits
      ''' without rescanning the older samples.
      ''' </summary>
      Public Sub Add(ByVal values() As Double)
        Dim vp As VT_DataPoint
        vp = New VT_DataPoint
        vp.m_time = DateTime.Now.Ticks
        vp.m_data = values
        m_data.Add(vp)

        For i As Integer = 0 To values.Length - 1
          m_min = Math.Min(m_min, values(i))
          m_max = Math.Max(m_max, values(i))
        Next

      End Sub
      Public ReadOnly Property Count As Integer
        Get
          Return m_data.Count
        End Get
      End Property
      Default Public ReadOnly Property Item(ByVal index As Integer) As VT_DataPoint
        Get
          Return m_data(index)
        End Get
      End Property
      ''' <summary>
      ''' The limits are recomputed from scratch, because the removed samples may have held the
      ''' extremes. N must not exceed Count, or RemoveRange throws.
      ''' </summary>
      Public Sub RemoveOldestItems(ByVal N As Integer)
        m_data.RemoveRange(0, N)
        ResetLimits()
      End Sub
      ''' <summary>
      ''' Scans every value in every sample. With no samples the sentinels remain, and MinimumValue
      ''' and MaximumValue hide them by returning 0.
      ''' </summary>
      Private Sub ResetLimits()
        m_min = Double.MaxValue
        m_max = Double.MinValue
        For i As Integer = 0 To m_data.Count - 1
          For j As Integer = 0 To m_data.Item(i).m_data.Length - 1
            m_min = Math.Min(m_min, m_data.Item(i).m_data(j))
            m_max = Math.Max(m_max, m_data.Item(i).m_data(j))
          Next
        Next
      End Sub
#End Region

    End Class
  End Class
End Namespace
