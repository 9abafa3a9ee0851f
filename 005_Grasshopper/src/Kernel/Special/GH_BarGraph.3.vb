' Draws a histogram of the numbers flowing into a floating number parameter, and gives an older
' boolean switch object its fixed two-part display. When data is collected, GH_BarGraph sorts the
' valid, finite values into equal-width bins and records each bin's count, the index of the
' tallest bin and each bin's height relative to it. GH_BarGraphAttributes.Render then reads Bars,
' MaxBarIndex and VolatileDataCount to choose percentage ticks, draws the stepped bar outline and
' labels it. A bar-count change from the menu expires the solution so the bins are rebuilt, while
' a colour change only redraws the canvas.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.HTML


Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Resizable canvas display for GH_BarGraph: a frame, a 6 px inset plot area, the bars, dashed
  ''' percentage lines and, when there is room, axis labels.
  ''' </summary>
  Public Class GH_BarGraphAttributes
    Inherits GH_ResizableAttributes(Of GH_BarGraph)

    Public Sub New(ByVal owner As GH_BarGraph)
      MyBase.New(owner)
      Me.Bounds = New Rectangle(0, 0, 150, 150)
    End Sub

    Public Overrides ReadOnly Property PathName() As String
      Get
        Return "BarGraph"
      End Get
    End Property

    ''' <summary>
    ''' Moves the stored bounds to the pivot and keeps the user-resized size, growing it to at least
    ''' MinimumSize so the plot area never becomes empty.
    ''' </summary>
    Protected Overrides Sub Layout()

      Dim boundsF As RectangleF = GH_Convert.ToRectangle(Me.Bounds)
      boundsF.Location = Me.Pivot
      If (boundsF.Width < MinimumSize.Width) Then
        boundsF.Width = MinimumSize.Width
      End If
      If (boundsF.Height < MinimumSize.Height) Then
        boundsF.Height = MinimumSize.Height
      End If
      Me.Bounds = boundsF

    End Sub

    ''' <summary>
    ''' The plot area is the object box inset by 6 units on every side, which matches the 6 unit
    ''' SizingBorders, so resize handles sit outside the drawn graph.
    ''' </summary>
    Private ReadOnly Property GraphBounds() As RectangleF
      Get
        Dim r = MyBase.Bounds
        r.Inflate(-6.0F, -6.0F)
        Return r
      End Get
    End Property

    Protected Overrides ReadOnly Property MinimumSize() As Size
      Get
        Return New Size(50, 50)
      End Get
    End Property
    Protected Overrides ReadOnly Property SizingBorders() As Padding
      Get
        Return New Padding(6)
      End Get
    End Property

    ''' <summary>
    ''' Wires are drawn only when sources exist. Objects are drawn only when the box is at least
    ''' partly in view: a capsule that is red on error, then fill, then bars or a no-data message,
    ''' and the outline last so it sits on top of the bars.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      If (channel = GH_CanvasChannel.Wires AndAlso Owner.SourceCount > 0) Then
        RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)
      End If
      If (channel = GH_CanvasChannel.Objects) Then
        Dim viewport As GH_Viewport = canvas.Viewport
        If viewport.IsVisible(Bounds, 10) Then

          Dim palette As GH_Capsule = Nothing
          If (Me.Owner.RuntimeMessageLevel = GH_RuntimeMessageLevel.Error) Then
            palette = GH_Capsule.CreateCapsule(Me.Bounds, GH_Palette.[Error], 5, 30)
          Else
            palette = GH_Capsule.CreateCapsule(Me.Bounds, GH_Palette.Hidden, 5, 30)
          End If
          palette.SetJaggedEdges(False, True)
          palette.AddInputGrip(InputGrip)
          palette.Render(graphics, Me.Selected, Me.Owner.Locked, True)
          palette.Dispose()

          Call canvas.SetSmartTextRenderingHint()

          Dim graph_area = GH_Convert.ToRectangle(GraphBounds)
          ' The outer rectangle is used for fill and outline, while the bars and tick lines use
          ' the inner rectangle, which may leave margins for labels.
          Dim local_graph_area = GraphRectangle(graph_area)

          RenderAreaFill(canvas, graph_area)
          If Owner.Bars IsNot Nothing AndAlso Owner.Bars.Count > 0 Then
            Dim factor As Double = 1.0
            ' A Nothing series means there is no tallest bar or no data to divide by, and then
            ' neither bars nor tick lines are drawn.
            Dim series = SolveScaleSeries(local_graph_area, factor)
            If series IsNot Nothing Then
              RenderGraphBars(canvas, local_graph_area, factor)
              RenderPercentLines(canvas, local_graph_area, series)
            End If
          Else
            ' Bars is Nothing until data has first been collected. After collection it always
            ' holds at least one bar, so this message appears only before the first solution.
            Dim stringBrush As New SolidBrush(Color.FromArgb(GH_Canvas.ZoomFadeLow, Color.Black))
            canvas.Graphics.DrawString("条状图不包含数据…", GH_FontServer.ConsoleAdjusted, stringBrush, graph_area, GH_TextRenderingConstants.CenterCenter)
            stringBrush.Dispose()
          End If
          RenderAreaOutline(canvas, graph_area)

        End If
      End If
    End Sub

    ''' <summary>
    ''' A box under 100 units wide or tall counts as small. The plot then fills the whole inset and
    ''' no numeric labels are drawn.
    ''' </summary>
    Private Function DrawSimpleGraph() As Boolean
      If (Bounds.Width < 100) Then
        Return True
      ElseIf (Bounds.Height < 100) Then
        Return True
      Else
        Return False
      End If
    End Function
    ''' <summary>
    ''' In the full layout this reserves 24 units on the left for percentage labels, 5 at the top so
    ''' the top label is not clipped, and 20 at the bottom for the min/max labels. For example, a
    ''' 138x138 inset becomes 114x113 starting 24 right and 5 down.
    ''' </summary>
    Private Function GraphRectangle(ByVal base As Rectangle) As Rectangle
      If (DrawSimpleGraph()) Then
        Return base
      Else
        base.Width -= 24
        base.X += 24
        base.Height -= 25
        base.Y += 5
        Return base
      End If
    End Function

    ''' <summary>
    ''' x is the share of all collected items that fall in the tallest bar. Bar heights are relative
    ''' to that bar (1.0), so factor = x / topTick shrinks them until the tallest bar reaches the
    ''' height of x on the tick scale. Example: 33 of 100 items gives x = 0.33, ticks up to 0.35,
    ''' factor ≈ 0.943. VolatileDataCount also counts items skipped during binning, so with only
    ''' invalid items x is 0 and every bar is flat.
    ''' </summary>
    Private Function SolveScaleSeries(ByVal rec As Rectangle, ByRef factor As Double) As Double()
      Dim idx = Owner.MaxBarIndex
      If (idx < 0) Then
        factor = 1.0
        Return Nothing
      Else
        Dim count = Owner.VolatileDataCount
        If (count <= 0) Then
          factor = 1.0
          Return Nothing
        Else
          Dim x = (CDbl(Owner.Bars(idx).m_count) / CDbl(count))
          Dim series = ScaleSeries(x)
          factor = (x / series(series.Length - 1))
          Return series
        End If
      End If
    End Function
    ''' <summary>
    ''' Picks tick values from 0 up to the first listed top that is at least x. Steps are whole
    ''' multiples where possible, and some sets end on an odd final step, such as 0.07 or 0.09. Any
    ''' x above 0.9 uses the full 0–100% scale.
    ''' </summary>
    Private Function ScaleSeries(ByVal x As Double) As Double()
      If (x <= 0.01) Then
        Return New Double() {0.0, 0.002, 0.004, 0.006, 0.008, 0.01}
      ElseIf (x <= 0.02) Then
        Return New Double() {0.0, 0.005, 0.01, 0.015, 0.02}
      ElseIf (x <= 0.03) Then
        Return New Double() {0.0, 0.01, 0.02, 0.03}
      ElseIf (x <= 0.04) Then
        Return New Double() {0.0, 0.01, 0.02, 0.03, 0.04}
      ElseIf (x <= 0.05) Then
        Return New Double() {0.0, 0.01, 0.02, 0.03, 0.04, 0.05}
      ElseIf (x <= 0.06) Then
        Return New Double() {0.0, 0.02, 0.04, 0.06}
      ElseIf (x <= 0.07) Then
        Return New Double() {0.0, 0.02, 0.04, 0.06, 0.07}
      ElseIf (x <= 0.08) Then
        Return New Double() {0.0, 0.02, 0.04, 0.06, 0.08}
      ElseIf (x <= 0.09) Then
        Return New Double() {0.0, 0.025, 0.05, 0.075, 0.09}
      ElseIf (x <= 0.1) Then
        Return New Double() {0.0, 0.025, 0.05, 0.075, 0.1}
      ElseIf (x <= 0.15) Then
        Return New Double() {0.0, 0.05, 0.1, 0.15}
      ElseIf (x <= 0.2) Then
        Return New Double() {0.0, 0.05, 0.1, 0.15, 0.2}
      ElseIf (x <= 0.25) Then
        Return New Double() {0.0, 0.05, 0.1, 0.15, 0.2, 0.25}
      ElseIf (x <= 0.3) Then
        Return New Double() {0.0, 0.1, 0.2, 0.3}
      ElseIf (x <= 0.35) Then
        Return New Double() {0.0, 0.1, 0.2, 0.3, 0.35}
      ElseIf (x <= 0.4) Then
        Return New Double() {0.0, 0.1, 0.2, 0.3, 0.4}
      ElseIf (x <= 0.5) Then
        Return New Double() {0.0, 0.1, 0.2, 0.3, 0.4, 0.5}
      ElseIf (x <= 0.6) Then
        Return New Double() {0.0, 0.2, 0.4, 0.6}
      ElseIf (x <= 0.7) Then
        Return New Double() {0.0, 0.2, 0.4, 0.6, 0.7}
      ElseIf (x <= 0.8) Then
        Return New Double() {0.0, 0.2, 0.4, 0.6, 0.8}
      ElseIf (x <= 0.9) Then
        Return New Double() {0.0, 0.2, 0.4, 0.6, 0.8, 0.9}
      Else
        Return New Double() {0.0, 0.25, 0.5, 0.75, 1.0}
      End If
    End Function

    ''' <summary>
    ''' Fill opacity rises with ZoomFadeLow up to 100 out of 255, so the plot stays translucent.
    ''' Below 5 the fill is skipped because it would be invisible.
    ''' </summary>
    Protected Sub RenderAreaFill(ByVal canvas As GH_Canvas, ByVal rec As Rectangle)
      Dim alpha = CInt(100.0 * CDbl(GH_Canvas.ZoomFadeLow) / 255.0)
      If (alpha < 5) Then Exit Sub

      Dim bBrush = New SolidBrush(Color.FromArgb(alpha, Color.White))
      canvas.Graphics.FillRectangle(bBrush, rec)
      bBrush.Dispose()
    End Sub
    ''' <summary>
    ''' The shadow strength is scaled down twice. At full fade, 255 gives 50 in the first step and
    ''' then CInt(50*50/255) = 10 in the second. The black edge itself is always drawn, with the
    ''' fade as its alpha.
    ''' </summary>
    Protected Sub RenderAreaOutline(ByVal canvas As GH_Canvas, ByVal rec As Rectangle)
      Dim shadow = CInt(50 * GH_Canvas.ZoomFadeLow / 255)
      If (shadow > 5) Then
        shadow = CInt(50 * shadow / 255)
        GH_GraphicsUtil.ShadowRectangle(canvas.Graphics, rec, 10, shadow)
      End If
      Dim pen_edge = New Pen(Color.FromArgb(GH_Canvas.ZoomFadeLow, Color.Black))
      canvas.Graphics.DrawRectangle(pen_edge, rec)
      pen_edge.Dispose()
    End Sub

    ''' <summary>
    ''' Builds one closed step-shaped path for all bars rather than one rectangle per bar. For each
    ''' bar the path rises or falls at the shared left edge and then runs across the top. Example: a
    ''' 100-wide plot with 10 bars puts right edges at Left+10, Left+20 and so on. A bar with
    ''' percent 0.5 in an 80-high plot with factor 1 has its top 40 above the bottom.
    ''' </summary>
    Protected Sub RenderGraphBars(ByVal canvas As GH_Canvas, ByVal rec As Rectangle, ByVal factor As Double)

      Dim path As GraphicsPath = New GraphicsPath
      Dim anchor_height = rec.Bottom
      Dim anchor_left = rec.Left
      ' The vertical midpoint decides where a count label goes. Labels for short bars sit above
      ' the bar top, and labels for tall bars sit inside just below it, so they stay within the
      ' plot.
      Dim half = CSng(0.5 * (rec.Top + rec.Bottom))
      Dim list_right = New List(Of Integer)(100)
      Dim list_fig = New List(Of String)(100)
      Dim list_box = New List(Of RectangleF)(100)

      For i = 0 To Owner.Bars.Count - 1

        ' Edges come from the running product (i+1)·width/count and are not added as a fixed step,
        ' so rounding never accumulates and the last edge lands exactly on rec.Right.
        Dim x_right = (rec.Left + (CInt(CDbl((i + 1)) * (CDbl(rec.Width) / CDbl(Owner.Bars.Count)))))
        Dim bar_height = (rec.Bottom - (CInt(CDbl(Owner.Bars(i).m_percent) * CDbl(rec.Height) * factor)))

        ' Equal neighbouring heights add no zero-length vertical segment, so adjacent bars of the
        ' same height merge into one flat top.
        If (bar_height <> anchor_height) Then
          path.AddLine(anchor_left, anchor_height, anchor_left, bar_height)
        End If
        ' A bar that rounds to zero width gets no top, tick or label. Its height still becomes the
        ' current height, so the next vertical step starts from it.
        If (x_right <> anchor_left) Then
          path.AddLine(anchor_left, bar_height, x_right, bar_height)
          list_right.Add(x_right)
          Dim sample_text As String = Owner.Bars(i).m_count.ToString()
          Dim sample_size = canvas.Graphics.MeasureString(sample_text, GH_FontServer.ConsoleSmallAdjusted)
          ' The count is shown only if its measured width fits strictly inside the bar; otherwise
          ' the bar is left unlabelled.
          If (sample_size.Width < (x_right - anchor_left)) Then
            list_fig.Add(sample_text)
            If bar_height > half Then
              list_box.Add(New RectangleF(anchor_left, bar_height - sample_size.Height, x_right - anchor_left, sample_size.Height))
            Else
              list_box.Add(New RectangleF(anchor_left, bar_height, x_right - anchor_left, sample_size.Height))
            End If
          End If
          anchor_left = x_right
        End If
        anchor_height = bar_height
      Next

      ' Brings the outline back down at the right edge. CloseFigure then joins it along the bottom
      ' to the starting corner.
      If (anchor_height <> rec.Bottom) Then
        path.AddLine(rec.Right, anchor_height, rec.Right, rec.Bottom)
      End If

      path.CloseFigure()

      Dim bar_brush = New SolidBrush(Owner.GraphColour)
      canvas.Graphics.FillPath(bar_brush, path)
      canvas.Graphics.DrawPath(Pens.Black, path)
      path.Dispose()
      bar_brush.Dispose()

      Dim f_c = GH_Canvas.ZoomFadeLow
      ' Counts and edge ticks fade with zoom and are skipped entirely when nearly transparent. The
      ' filled bars and their black outline above stay at full strength.
      If (f_c <= 5) Then Exit Sub
      Dim c_digits = New SolidBrush(Color.FromArgb(f_c, Color.Black))
      Dim c_border = New Pen(Color.FromArgb(f_c, Color.Black))

      For i = 0 To list_fig.Count - 1
        canvas.Graphics.DrawString(list_fig.Item(i), GH_FontServer.ConsoleSmallAdjusted, c_digits, list_box.Item(i), GH_TextRenderingConstants.CenterCenter)
      Next
      For Each border In list_right
        canvas.Graphics.DrawLine(c_border, border, rec.Bottom - 3, border, rec.Bottom)
      Next

      c_digits.Dispose()
      c_border.Dispose()
    End Sub
    ''' <summary>
    ''' Draws one dashed line per tick. Each height is the tick divided by the top tick, so the top
    ''' tick always lies on rec.Top and 0 on rec.Bottom. This matches the factor applied to the
    ''' bars, because a bar with share s is drawn at s/topTick of the height.
    ''' </summary>
    Protected Sub RenderPercentLines(ByVal canvas As GH_Canvas, ByVal rec As Rectangle, ByVal series As Double())
      Dim pct_col = CInt(100.0 * CDbl(GH_Canvas.ZoomFadeMedium) / 255.0)
      If (pct_col < 5) Then Exit Sub

      Dim bPen = New Pen(Color.FromArgb(pct_col, Color.Black))
      bPen.DashPattern = New Single() {2.0F, 2.0F}
      Dim bBrush = New SolidBrush(Color.FromArgb(pct_col, Color.Black))
      Dim drawDigits = New Boolean()
      ' Labels need both the full layout and a zoom of at least 0.5. Otherwise only the lines are
      ' drawn.
      drawDigits = Not (DrawSimpleGraph())
      If (canvas.Viewport.Zoom < 0.5F) Then
        drawDigits = False
      End If

      For i As Integer = 0 To series.GetUpperBound(0)

        Dim f = series(i) / series(series.Length - 1)
        Dim y = CInt(rec.Bottom - (f * rec.Height))
        canvas.Graphics.DrawLine(bPen, rec.Left, y, rec.Right, y)

        If (drawDigits = True) Then
          ' Ticks are fractions shown as percentages to one decimal place, so 0.025 prints as
          ' "2.5%".
          Dim text As String = String.Format("{0}%", Math.Round(series(i) * 100.0, 1))
          Dim sz As Size = Size.Ceiling(GH_FontServer.MeasureString(text, GH_FontServer.ConsoleSmallAdjusted))
          ' The label is right-aligned into the left margin and centred on its line. It is clamped
          ' so the top label never rises above the object box.
          canvas.Graphics.DrawString(text, GH_FontServer.ConsoleSmallAdjusted, bBrush, rec.Left - sz.Width, Math.Max(y - 0.5F * sz.Height, Bounds.Top))
        End If

      Next

      If (drawDigits = True) Then
        ' The first bar's lower bound and the last bar's upper bound are the data minimum and
        ' maximum. They go under the left and right ends of the axis.
        Dim min As String = String.Format("{0:0.0####}", Math.Round(Owner.Bars(0).m_min, 4))
        ' A fixed-point format can get very long for large magnitudes, such as 1e20 written out in
        ' full. When it exceeds 10 characters the default ToString form is used, which can switch
        ' to exponent notation.
        If (min.Length > 10) Then min = Math.Round(Owner.Bars(0).m_min, 4).ToString()
        canvas.Graphics.DrawString(min, GH_FontServer.ConsoleSmallAdjusted, bBrush, rec.Left, rec.Bottom + 2)

        Dim max As String = String.Format("{0:0.0####}", Math.Round(Owner.Bars(Owner.Bars.Count - 1).m_max, 4))
        If max.Length > 10 Then max = Math.Round(Owner.Bars(Owner.Bars.Count - 1).m_max, 4).ToString()
        Dim max_size = GH_FontServer.MeasureString(max, GH_FontServer.ConsoleSmallAdjusted)
        canvas.Graphics.DrawString(max, GH_FontServer.ConsoleSmallAdjusted, bBrush, rec.Right - max_size.Width, rec.Bottom + 2)

      End If

      bPen.Dispose()
      bBrush.Dispose()
    End Sub

  End Class

End Namespace


Namespace Grasshopper.Kernel.Special

  ''' <summary>
  ''' Floating number parameter that bins its collected values into a histogram and exposes the bins
  ''' to GH_BarGraphAttributes for drawing.
  ''' </summary>
  Public Class GH_BarGraph
    Inherits GH_Param(Of Grasshopper.Kernel.Types.GH_Number)

#Region "Declarations"
    ''' <summary>
    ''' One bin. m_min and m_max are its value range, m_count is how many values fell in it, and
    ''' m_percent is its count divided by the tallest bin's count, so the tallest bin has 1.0.
    ''' </summary>
    Public Class GH_BarData
      Public m_min As Double
      Public m_max As Double
      Public m_count As Integer
      Public m_percent As Double

      Public Sub New(ByVal min As Double, ByVal max As Double)
        m_min = min
        m_max = max
        m_count = 0
        m_percent = 0.0
      End Sub

    End Class

    ''' <summary>
    ''' Rebuilt on every data collection. It is Nothing before the first one and holds at least one
    ''' bin after it.
    ''' </summary>
    Private m_bars As List(Of GH_BarData)
    ''' <summary>
    ''' Requested number of bins. It is used only when the values are not all equal, and the menu
    ''' limits it to 1–9999.
    ''' </summary>
    Private m_barcount As Integer = 10
    ''' <summary>
    ''' -1 means no bins have been computed yet. After collection it is always a valid index into
    ''' m_bars.
    ''' </summary>
    Private m_maxindex As Integer = -1
    Private m_graphcolour As Color = Color.FromArgb(255, 0, 90)
#End Region

#Region "Constructors"

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("条状图", "Bar Graph", "用条状图表示一组数字", "显示", "Graphs"))
    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_BarGraphAttributes(Me)
    End Sub

#End Region

#Region "Vital properties"

    Public Overrides ReadOnly Property Kind() As GH_ParamKind
      Get
        Return GH_ParamKind.floating
      End Get
    End Property

    Public Overrides ReadOnly Property TypeName() As String
      Get
        Return "Number"
      End Get
    End Property


    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.primary
      End Get
    End Property

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_BarGraph_24x24
      End Get
    End Property

    Public ReadOnly Property Bars() As List(Of GH_BarData)
      Get
        Return m_bars
      End Get
    End Property

    Public ReadOnly Property MaxBarIndex() As Integer
      Get
        Return m_maxindex
      End Get
    End Property

    Public ReadOnly Property MaxBar() As GH_BarData
      Get
        If (m_maxindex < 0) Then Return Nothing
        Return m_bars(m_maxindex)
      End Get
    End Property

    Public Property BarCount() As Integer
      Get
        Return m_barcount
      End Get
      Set(ByVal value As Integer)
        m_barcount = value
      End Set
    End Property

    ''' <summary>
    ''' Runs after each data collection and replaces all bin state. Null items, invalid items and
    ''' infinite values are left out of the bins. They still count in VolatileDataCount, which the
    ''' attributes use as the denominator for percentages.
    ''' </summary>
    Protected Overrides Sub OnVolatileDataCollected()
      m_bars = Nothing
      m_maxindex = -1
      Dim min = Double.MaxValue
      Dim max = Double.MinValue
      Dim count = New List(Of Double)(Me.VolatileDataCount)
      For Each branch In m_data.Branches
        For Each item In branch
          If (item IsNot Nothing AndAlso item.IsValid AndAlso Not Double.IsInfinity(item.Value)) Then
            count.Add(item.Value)
            min = Math.Min(min, item.Value)
            max = Math.Max(max, item.Value)
          End If
        Next
      Next
      count.TrimExcess()

      ' With no usable values, one empty bin spanning all reals keeps Bars non-empty. MaxBarIndex
      ' is then 0 while its count is zero, so the tick scale starts at its smallest set and the
      ' bar stays flat.
      If (count.Count = 0) Then
        Dim empty_bar As New GH_BarData(Double.NegativeInfinity, Double.PositiveInfinity)
        empty_bar.m_percent = 0.0
        empty_bar.m_count = 0
        m_bars = New List(Of GH_BarData)(1)
        m_bars.Add(empty_bar)
        m_maxindex = 0
      ElseIf (Math.Abs(min - max) < 0.000001) Then
        Dim single_bar As New GH_BarData(min, max)
        single_bar.m_percent = 1.0
        single_bar.m_count = count.Count
        m_bars = New List(Of GH_BarData)(1)
        m_bars.Add(single_bar)
        m_maxindex = 0
      Else

        m_bars = New List(Of GH_BarData)(m_barcount)
        ' Bins are equal-width and contiguous. Bin i covers [min + i·h, min + (i+1)·h).
        Dim h = (max - min) / m_barcount
        For i As Integer = 0 To m_barcount - 1
          Dim r0 = min + (i * h)
          Dim r1 = r0 + h
          Dim b As New GH_BarData(r0, r1)
          m_bars.Add(b)
        Next
        Dim hI = 1.0 / (max - min)
        For Each v As Double In count
          ' The index is the value's position scaled to the bin count. For example, with min 0,
          ' max 10 and 10 bins, 3.7 goes to bin 3. The maximum itself gives floor(10) = 10, which
          ' is clamped to the last bin so it is included.
          Dim index = CInt(Math.Floor(m_bars.Count * hI * (v - min)))
          If (index >= m_barcount) Then
            index = m_barcount - 1
          End If
          m_bars(index).m_count += 1
        Next

        Dim maxcount As Integer = 0
        For i As Integer = 0 To m_bars.Count - 1
          ' Using >= means that when several bins tie for the largest count, the last of them
          ' becomes MaxBarIndex.
          If (m_bars(i).m_count >= maxcount) Then
            maxcount = m_bars(i).m_count
            m_maxindex = i
          End If
        Next

        For Each bar In m_bars
          If (maxcount = 0) Then
            bar.m_percent = 0.0
          Else
            bar.m_percent = (CDbl(bar.m_count) / CDbl(maxcount))
          End If
        Next
      End If

    End Sub

#End Region

#Region "Appearance properties"
    Public Property GraphColour() As Color
      Get
        Return m_graphcolour
      End Get
      Set(ByVal value As Color)
        m_graphcolour = value
      End Set
    End Property
    Public Overrides ReadOnly Property IconCapableUI() As Boolean
      Get
        Return False
      End Get
    End Property
#End Region

#Region "User interfaces"
    ''' <summary>
    ''' Adds a numeric box for the bar count and a colour picker. The box's Tag keeps the count from
    ''' when the menu opened, so Escape can restore it.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      GH_DocumentObject.Menu_AppendSeparator(menu)

      Dim barmenu = GH_DocumentObject.Menu_AppendItem(menu, "条数(&B)")
      Dim control As New NumericUpDown
      control.Minimum = 1
      control.Maximum = 9999
      control.DecimalPlaces = 0
      control.ThousandsSeparator = True
      control.Value = Me.BarCount
      control.Increment = 1
      control.Tag = Me.BarCount

      AddHandler control.ValueChanged, AddressOf Menu_BarCountChanged

      Call GH_DocumentObject.Menu_AppendCustomItem(barmenu.DropDown, control, New GH_MenuCustomControl.KeyDownEventHandler(AddressOf Menu_BarCountKeyDown), True, 200, True)

      Dim colmenu = GH_DocumentObject.Menu_AppendItem(menu, "色彩(&C)")
      GH_DocumentObject.Menu_AppendColourPicker(colmenu.DropDown, m_graphcolour, New GH_DocumentObject.ColourEventHandler(AddressOf ColourPicker_ColourChanged))

    End Sub


    ''' <summary>
    ''' ValueChanged fires for every step in the box. An undo record and a re-solve happen only when
    ''' the value actually differs, and the re-solve is needed because the bins depend on the count.
    ''' </summary>
    Protected Sub Menu_BarCountChanged(ByVal sender As Object, ByVal e As System.EventArgs)
      Dim num = DirectCast(sender, NumericUpDown)
      If (Me.BarCount <> Convert.ToInt32(num.Value)) Then
        Me.RecordUndoEvent("条状图条数")
        Me.BarCount = Convert.ToInt32(num.Value)
        Me.Attributes.ExpireLayout()
        Me.ExpireSolution(True)
      End If
    End Sub
    ''' <summary>
    ''' Escape or Cancel puts back the count from when the menu opened and re-solves. No undo record
    ''' is made, since the ValueChanged edits are being cancelled.
    ''' </summary>
    Protected Sub Menu_BarCountKeyDown(ByVal sender As Grasshopper.GUI.GH_MenuCustomControl, ByVal e As KeyEventArgs)
      Select Case (e.KeyCode)
        Case Keys.Cancel, Keys.Escape
          Dim cnt = Convert.ToInt32(DirectCast(sender.Control, NumericUpDown).Tag)
          Me.BarCount = cnt
          Me.Attributes.ExpireLayout()
          Me.ExpireSolution(True)

      End Select
    End Sub

    ''' <summary>
    ''' Colour affects only drawing and not the bins, so the canvas is redrawn without expiring the
    ''' solution.
    ''' </summary>
    Private Sub ColourPicker_ColourChanged(ByVal sender As GH_ColourPicker, ByVal e As GH_ColourPickerEventArgs)
      m_graphcolour = e.Colour
      Me.Attributes.ExpireLayout()
      Instances.RedrawCanvas()
    End Sub

#End Region

#Region "Description properties"

    ''' <summary>
    ''' The text depends on the number of sources, with its own wording for none and for exactly
    ''' one. The source forms add the value count and the data description.
    ''' </summary>
    Public Overrides ReadOnly Property InstanceDescription() As String
      Get
        Dim i = Me.SourceCount
        Dim n = Me.VolatileDataCount

        Select Case (i)
          Case 0
            Return String.Format("空条状图对象")
          Case 1
            Return String.Format("{0}个值继承自1个来源…", n) & Environment.NewLine & Me.VolatileDataDescription()
          Case Else
            Return String.Format("{0}个值继承自{1}个来源…", n, i) & Environment.NewLine & Me.VolatileDataDescription()
        End Select

      End Get
    End Property

#End Region

#Region "Help Documentation"

    Protected Friend Overrides Function HtmlHelp_Source() As String
      Dim html As New GH_HtmlFormatter(Me) With {.Title = "条状图", .Description = "条状图电池显示一组数字的分布。" & _
                                                      "整个数字范围(由集合中最小和最大数字之间的差定义)被细分为多个等长区域。" & _
                                                      "然后，每个子区域中包含的数字数量决定该区域条的高度。<BR><BR>" & _
                                                      "水平百分比线表示特定条在整个集合中所占的百分比。在典型情况下，全部条的总和等于100％，但是在条形分配过程中会跳过无效数(#NaN)，但它们仍然用于总计数。" & _
                                                      "因此，若你在条状图电池中输入#NaN值，则全部条的总和将小于100％。若是这种情况，将不会显示警告。<BR><BR>", .ContactURI = "https://discourse.example/"}
      html.AddRemark("你可以通过电池菜单更改条数。默认值为10。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("你可以通过电池菜单更改条的色彩。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)
      html.AddRemark("若图形区域较小，则不会绘制数字刻度，以便最大化显示条。", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

      Return html.HtmlFormat()
    End Function

#End Region

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{E1905A16-DA43-4705-BD65-41D34328C4E6}")
      End Get
    End Property

#Region "IO Methods"

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetInt32("BarCount", m_barcount)
      writer.SetDrawingColor("BarColor", m_graphcolour)
      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Defaults are assigned before the TryGet calls, so the fields start from known values and not
    ''' from whatever this instance held before, and the base data is read after them.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      m_barcount = 10
      m_graphcolour = Color.FromArgb(255, 0, 90)
      reader.TryGetInt32("BarCount", m_barcount)
      reader.TryGetDrawingColor("BarColor", m_graphcolour)
      Return MyBase.Read(reader)
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Fixed-size display for the older boolean switch: a nickname capsule on the left and a 40 unit
  ''' value capsule on the right carrying the output grip.
  ''' </summary>
  Public Class GH_BooleanSwitchAttributesObsolete
    Inherits GH_Attributes(Of GH_BooleanSwitch_Obsolete)

    ''' <summary>
    ''' Both capsules are built lazily in PrepareForRender from the current Bounds and are thrown
    ''' away by ExpireLayout, so they always match the latest layout.
    ''' </summary>
    Private m_switchCapsule As GH_Capsule
    Private m_nameCapsule As GH_Capsule

    Public Sub New(ByVal owner As GH_BooleanSwitch_Obsolete)
      MyBase.New(owner)
      Me.PerformLayout()
    End Sub

    ''' <summary>
    ''' Disposes the cached capsules as well as expiring the layout, so the next PrepareForRender
    ''' rebuilds them at the new size and with the current nickname.
    ''' </summary>
    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()
      If (Me.m_nameCapsule IsNot Nothing) Then
        Me.m_nameCapsule.Dispose()
        Me.m_nameCapsule = Nothing
      End If
      If (Me.m_switchCapsule IsNot Nothing) Then
        Me.m_switchCapsule.Dispose()
        Me.m_switchCapsule = Nothing
      End If
    End Sub

    Protected Overrides Sub Layout()
      Dim nicknamesize = GH_FontServer.MeasureString(Me.Owner.NickName, GH_FontServer.Standard)
      ' Width is the nickname width plus 10 (at least 20), plus 40 for the value area. Height is
      ' fixed at 20, and the result is snapped to whole units.
      Me.Bounds = New RectangleF(Me.Pivot.X, Me.Pivot.Y, Math.Max(20.0!, CSng(nicknamesize.Width + 10.0!)) + 40.0!, 20.0!)
      Me.Bounds = GH_Convert.ToRectangle(Me.Bounds)
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property TooltipEnabled As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' A left double-click toggles the value with an undo record. It expires the layout so the
    ''' capsules are rebuilt and expires the solution so the new value propagates. Other buttons are
    ''' passed on.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Dim findValue As GH_ObjectResponse
      Dim arg0 As MouseButtons = e.Button
      If (arg0 = MouseButtons.Left) Then
        Me.Owner.RecordUndoEvent("切换开关")
        Me.Owner.SwitchValue = Not Me.Owner.SwitchValue
        Me.ExpireLayout()
        Me.Owner.ExpireSolution(True)
        findValue = GH_ObjectResponse.Handled
      Else
        findValue = GH_ObjectResponse.Ignore
      End If
      Return findValue
    End Function

    ''' <summary>
    ''' The name capsule takes everything except the right 40 units, and the switch capsule takes
    ''' exactly those 40 units.
    ''' </summary>
    Protected Overrides Sub PrepareForRender(ByVal canvas As GH_Canvas)
      If (Me.m_nameCapsule Is Nothing) Then
        Dim objectBox As RectangleF = Me.Bounds
        objectBox.Width = CSng(objectBox.Width - 40.0!)
        Me.m_nameCapsule = GH_Capsule.CreateTextCapsule(objectBox, objectBox, GH_Palette.Hidden, Me.Owner.NickName)
      End If
      If (Me.m_switchCapsule Is Nothing) Then
        Dim switchBox As RectangleF = Me.Bounds
        switchBox.X = switchBox.Right - 40.0!
        switchBox.Width = 40.0!
        Me.m_switchCapsule = GH_Capsule.CreateCapsule(switchBox, GH_Palette.Normal)
        Me.m_switchCapsule.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub

    ''' <summary>
    ''' Both capsules must exist, so this relies on PrepareForRender having run; a missing one is
    ''' traced with an assertion instead of drawn. The True/False text is left out at zoom 0.5 or
    ''' below, where it would be too small to read.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Dim arg0 As GH_CanvasChannel = channel
      If (arg0 = GH_CanvasChannel.Objects) Then
        Dim flag As Boolean = canvas.Viewport.IsVisible(Me.Bounds, 10.0F)
        If flag Then
          If (Me.m_nameCapsule Is Nothing) Then
            Tracing.Assert(New Guid("{B7FB2151-7F37-4e8d-B3B9-35FB69953CCB}"), "ObjectBox是空值")
          Else
            If (Me.m_switchCapsule Is Nothing) Then
              Tracing.Assert(New Guid("{B7FB2151-7F37-4e8d-B3B9-35FB69953CCB}"), "SwitchBox是空值")
            Else
              Me.m_nameCapsule.Render(graphics, Selected, Owner.Locked, True)
              Me.m_switchCapsule.Render(graphics, Selected, Owner.Locked, False)
              If (canvas.Viewport.Zoom <= 0.5) Then
                Return
              End If
              If (Me.Owner.SwitchValue) Then
                graphics.DrawString("True", GH_FontServer.Standard, Brushes.Black, (CSng(Me.m_switchCapsule.Box.X) + 4.0!), CSng((Me.m_switchCapsule.Box.Y + 3)))
              Else
                graphics.DrawString("False", GH_FontServer.Standard, Brushes.Black, (CSng(Me.m_switchCapsule.Box.X) + 4.0!), CSng((Me.m_switchCapsule.Box.Y + 3)))
              End If
            End If
          End If
        End If
      End If
    End Sub

  End Class

End Namespace
