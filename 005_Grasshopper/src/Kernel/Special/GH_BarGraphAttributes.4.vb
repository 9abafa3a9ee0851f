' Lays out and paints a resizable bar-graph object on the canvas: a capsule background, a filled
' step outline of the owner's bars scaled against a rounded percentage axis, dashed grid lines and
' text labels. Layout_Internal places the box at Pivot, clamps it to the minimum size and derives
' the inset content box. ExpireLayout_Internal disposes the cached capsule so that
' Render_CreateUIObjects builds a new one, which Render_Internal then draws on the Objects
' channel. Render_Internal gets an axis series and a stretch factor from SolveScaleSeries and
' passes them to RenderGraphBars and RenderPercentLines. DrawSimpleGraph decides whether axis
' margins and labels are drawn.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes

Imports System.Drawing.Drawing2D

Namespace Grasshopper.Kernel.Special
  Public Class GH_BarGraphAttributes
    Inherits Grasshopper.Kernel.Attributes.GH_ResizableAttributes(Of GH_BarGraph)

#Region "Constructor"

    Public Sub New(ByVal nOwner As GH_BarGraph)
      MyBase.New(nOwner)
      ' The default box is 150 by 150; the content box equals it only until Layout_Internal insets
      ' it.
      m_boundingbox = New Rectangle(0, 0, 150, 150)
      m_contentbox = m_boundingbox
    End Sub

    Public Overrides ReadOnly Property PathName() As String
      Get
        Return "BarGraph"
      End Get
    End Property

#End Region

#Region "Resizable attributes support"

    Protected Overrides Sub Layout_Internal()
      m_boundingbox = GH_Convert.ToRectangle(m_boundingbox)
      m_boundingbox.Location = Pivot

      ' Each dimension is clamped on its own to MinimumSize, so a 20 by 200 box becomes 50 by 200.
      If m_boundingbox.Width < MinimumSize.Width Then m_boundingbox.Width = MinimumSize.Width
      If m_boundingbox.Height < MinimumSize.Height Then m_boundingbox.Height = MinimumSize.Height

      m_contentbox = m_boundingbox
      ' The 6-pixel inset matches the SizingBorders padding, so a 150 by 150 box gives a 138 by
      ' 138 content area.
      m_contentbox.Inflate(-6, -6)
    End Sub

    Protected Overrides Sub ExpireLayout_Internal()
      ' Dropping the capsule makes the next Render_CreateUIObjects call rebuild it with the
      ' current bounds and message level.
      If (r_graphbox IsNot Nothing) Then
        r_graphbox.Dispose()
        r_graphbox = Nothing
      End If
    End Sub

    Protected Overrides ReadOnly Property MinimumSize() As System.Drawing.Size
      Get
        Return New Size(50, 50)
      End Get
    End Property
    Protected Overrides ReadOnly Property SizingBorders() As System.Windows.Forms.Padding
      Get
        Return New Padding(6)
      End Get
    End Property

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Return GH_ObjectResponse.Ignore
    End Function

#End Region

#Region "Graph Render Methods"

    ''' <summary>
    ''' Cached background capsule: Nothing until Render_CreateUIObjects runs, and reset whenever the
    ''' layout expires.
    ''' </summary>
    Protected r_graphbox As GH_Capsule

    Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As GH_Canvas)
      If (r_graphbox Is Nothing) Then
        ' The palette is chosen only when the capsule is built, so a change in error state appears
        ' only after the layout expires.
        If Me.m_owner.RuntimeMessageLevel = GH_RuntimeMessageLevel.Error Then
          r_graphbox = GH_Capsule.CreateCapsule(m_boundingbox, GH_Palette.Error, 5, 30)
        Else
          r_graphbox = GH_Capsule.CreateCapsule(m_boundingbox, GH_Palette.Hidden, 5, 30)
        End If

        r_graphbox.AddInputGrip(Me.InputGrip.Y)
        r_graphbox.AddOutputGrip(Me.OutputGrip.Y)
      End If
    End Sub

    Protected Overrides Sub Render_Internal(ByVal iCanvas As GH_Canvas, ByVal iChannel As GH_CanvasChannel)
      If (iChannel = GH_CanvasChannel.Wires) Then
        ' Wires are drawn only on the Wires channel, and only when the owner has sources.
        If (Me.m_owner.SourceCount > 0) Then RenderConnections(iCanvas.Painter, Me.m_owner.Sources, Me.m_owner.WireDisplay)
      End If

      If (iChannel = GH_CanvasChannel.Objects) Then
        ' Objects outside the viewport, padded by 10 units, are skipped entirely.
        If (iCanvas.Viewport.IsVisible(Me.BoundingBox, 10.0F) = False) Then Exit Sub
        If (Me.r_graphbox Is Nothing) Then Global_Proc.ASSERT(New Guid("{2C446817-7D7F-48c6-A99C-741CEC3596D5}"), "Graphbox is null") : Exit Sub

        Me.r_graphbox.Render(iCanvas.Graphics, Me.Selected, Me.m_owner.Locked, True)

        ' ClearType is used only at exactly 100% zoom; every other zoom level gets anti-aliased
        ' text.
        If iCanvas.Viewport.Zoom = 1.0F Then
          iCanvas.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_ClearType
        Else
          iCanvas.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_AntiAlias
        End If

        Dim rec_content As Rectangle = GH_Convert.ToRectangle(m_contentbox)
        Dim rec_graph As Rectangle = GraphRectangle(rec_content)

        RenderAreaFill(iCanvas, rec_content)

        ' With no bars, the placeholder text is drawn instead of the graph.
        If (m_owner.Bars IsNot Nothing AndAlso m_owner.Bars.Count > 0) Then
          Dim factor As Double = 1.0
          Dim series() As Double = SolveScaleSeries(rec_graph, factor)
          ' The series is Nothing when there is no tallest bar or no data, and then only the fill
          ' and outline appear.
          If (series IsNot Nothing) Then
            RenderGraphBars(iCanvas, rec_graph, factor)
            RenderPercentLines(iCanvas, rec_graph, series)
          End If
        Else
          ' The placeholder text is suppressed at zoom 0.4 and below.
          If iCanvas.Viewport.Zoom > 0.4F Then
            Dim sf As StringFormat = New StringFormat
            sf.LineAlignment = StringAlignment.Center
            sf.Alignment = StringAlignment.Center
            sf.Trimming = StringTrimming.EllipsisCharacter

            Dim br As SolidBrush = New SolidBrush(Color.FromArgb(100, Color.Black))
            iCanvas.Graphics.DrawString("Bar graph contains no data…", GH_FontServer.Script, br, rec_content, sf)
            br.Dispose()
            sf.Dispose()
          End If
        End If

        ' The outline is drawn last so it sits on top of the bars and labels.
        RenderAreaOutline(iCanvas, rec_content)
      End If
    End Sub
    ''' <summary>
    ''' Returns True when the content box is narrower or shorter than 100 pixels; axis margins and
    ''' labels are then dropped.
    ''' </summary>
    Public Function DrawSimpleGraph() As Boolean
      If (m_contentbox.Width < 100) Then Return True
      If (m_contentbox.Height < 100) Then Return True
      Return False
    End Function
    Protected Function GraphRectangle(ByVal base As Rectangle) As Rectangle
      If (DrawSimpleGraph()) Then Return base
      ' This leaves 24 pixels on the left for percentage labels, 5 at the top and 20 below for the
      ' min/max labels. For example, a 138 by 138 box at (6,6) becomes 114 by 113 at (30,11).
      base.Width -= 24
      base.X += 24
      base.Height -= 25
      base.Y += 5
      Return base
    End Function
    ''' <summary>
    ''' Returns the axis tick values and sets factor to the tallest bar's fraction divided by the
    ''' top tick. For example, 37 of 100 values gives 0.37, which selects the series ending at 0.4,
    ''' so factor is 0.925.
    ''' </summary>
    Protected Function SolveScaleSeries(ByVal rec As Rectangle, ByRef factor As Double) As Double()
      Dim maxindex As Integer = m_owner.MaxBarIndex
      If maxindex < 0 Then factor = 1.0 : Return Nothing
      Dim datacount As Integer = m_owner.VolatileDataCount
      If datacount <= 0 Then factor = 1.0 : Return Nothing

      ' MaxBarIndex must be a valid index into Bars; its count divided by the total data count is
      ' the highest fraction shown.
      Dim max As Double = CDbl(m_owner.Bars(maxindex).m_count) / CDbl(datacount)
      Dim series() As Double = ScaleSeries(max)
      factor = max / series(series.Length - 1)

      Return series
    End Function
    ''' <summary>
    ''' Picks the first tick table whose top value is at least x, so 0.37 gets 0 to 0.4 in steps of
    ''' 0.1. Any value above 0.9 falls through to quarters up to 1.0.
    ''' </summary>
    Protected Function ScaleSeries(ByVal x As Double) As Double()
      If x <= 0.01 Then Return New Double() {0.0, 0.002, 0.004, 0.006, 0.008, 0.01}
      If x <= 0.02 Then Return New Double() {0.0, 0.005, 0.01, 0.015, 0.02}
      If x <= 0.03 Then Return New Double() {0.0, 0.01, 0.02, 0.03}
      If x <= 0.04 Then Return New Double() {0.0, 0.01, 0.02, 0.03, 0.04}
      If x <= 0.05 Then Return New Double() {0.0, 0.01, 0.02, 0.03, 0.04, 0.05}
      If x <= 0.06 Then Return New Double() {0.0, 0.02, 0.04, 0.06}
      If x <= 0.07 Then Return New Double() {0.0, 0.02, 0.04, 0.06, 0.07}
      If x <= 0.08 Then Return New Double() {0.0, 0.02, 0.04, 0.06, 0.08}
      If x <= 0.09 Then Return New Double() {0.0, 0.025, 0.05, 0.075, 0.09}
      If x <= 0.1 Then Return New Double() {0.0, 0.025, 0.05, 0.075, 0.1}
      If x <= 0.15 Then Return New Double() {0.0, 0.05, 0.1, 0.15}
      If x <= 0.2 Then Return New Double() {0.0, 0.05, 0.1, 0.15, 0.2}
      If x <= 0.25 Then Return New Double() {0.0, 0.05, 0.1, 0.15, 0.2, 0.25}
      If x <= 0.3 Then Return New Double() {0.0, 0.1, 0.2, 0.3}
      If x <= 0.35 Then Return New Double() {0.0, 0.1, 0.2, 0.3, 0.35}
      If x <= 0.4 Then Return New Double() {0.0, 0.1, 0.2, 0.3, 0.4}
      If x <= 0.5 Then Return New Double() {0.0, 0.1, 0.2, 0.3, 0.4, 0.5}
      If x <= 0.6 Then Return New Double() {0.0, 0.2, 0.4, 0.6}
      If x <= 0.7 Then Return New Double() {0.0, 0.2, 0.4, 0.6, 0.7}
      If x <= 0.8 Then Return New Double() {0.0, 0.2, 0.4, 0.6, 0.8}
      If x <= 0.9 Then Return New Double() {0.0, 0.2, 0.4, 0.6, 0.8, 0.9}

      Return New Double() {0.0, 0.25, 0.5, 0.75, 1.0}
    End Function
    Protected Sub RenderAreaFill(ByVal iCanvas As GH_Canvas, ByVal rec As Rectangle)
      Dim br As SolidBrush = New SolidBrush(Color.FromArgb(100, Color.White))
      iCanvas.Graphics.FillRectangle(br, rec)
      br.Dispose()
    End Sub
    Protected Sub RenderAreaOutline(ByVal iCanvas As GH_Canvas, ByVal rec As Rectangle)
      GH_GraphicsUtil.RectangleShadow(iCanvas.Graphics, rec, 10, 50)
      iCanvas.Graphics.DrawRectangle(System.Drawing.Pens.Black, rec)
    End Sub
    ''' <summary>
    ''' Traces all bars as one closed stair-step outline from left to right, collecting label and
    ''' tick positions along the way.
    ''' </summary>
    Protected Sub RenderGraphBars(ByVal iCanvas As GH_Canvas, ByVal rec As Rectangle, ByVal factor As Double)
      Dim path As GraphicsPath = New GraphicsPath

      Dim bottom As Integer = rec.Bottom
      Dim left As Integer = rec.Left
      ' half is the vertical middle of the graph and decides whether a label sits above or below a
      ' bar top.
      Dim half As Single = 0.5F * CType(rec.Top + rec.Bottom, Single)

      Dim deflist As List(Of Integer) = New List(Of Integer)(100)
      Dim textlist As List(Of String) = New List(Of String)(100)
      Dim reclist As List(Of RectangleF) = New List(Of RectangleF)(100)

      Dim i As Integer
      For i = 0 To m_owner.Bars.Count - 1
        ' Right edges are computed from the cumulative bar width, so rounding errors do not add up
        ' and the last edge lands on rec.Right. With 4 bars over 114 pixels the offsets are 28,
        ' 57, 86 and 114, since Convert.ToInt32 rounds half to even.
        Dim xi As Integer = rec.Left + Convert.ToInt32((i + 1) * CDbl(rec.Width / CDbl(m_owner.Bars.Count)))
        Dim yi As Integer = rec.Bottom - Convert.ToInt32(m_owner.Bars(i).m_percent * rec.Height * factor)

        ' A riser is added only when the height changes, which avoids zero-length segments.
        If yi <> bottom Then path.AddLine(left, bottom, left, yi)
        ' A bar that rounds to zero width adds no top edge, label or tick, but its height still
        ' becomes the start of the next riser.
        If xi <> left Then
          path.AddLine(left, yi, xi, yi)
          deflist.Add(xi)

          Dim str As String = m_owner.Bars(i).m_count.ToString
          Dim sz As SizeF = iCanvas.Graphics.MeasureString(str, GH_FontServer.Small)

          ' A count label is kept only when it is narrower than its bar.
          If sz.Width < (xi - left) Then
            textlist.Add(str)
            ' Short bars, whose tops lie below the middle, get their label just above the top
            ' edge; tall bars get it just inside, below the top edge.
            If yi > half Then
              reclist.Add(New RectangleF(left, CType(yi - sz.Height, Single), CType(xi - left, Single), sz.Height))
            Else
              reclist.Add(New RectangleF(left, yi, CType(xi - left, Single), sz.Height))
            End If
          End If

          left = xi
        End If
        bottom = yi
      Next i
      ' The last drop to the baseline happens at the right edge, and CloseFigure runs back along
      ' the bottom to the starting corner.
      If bottom <> rec.Bottom Then path.AddLine(rec.Right, bottom, rec.Right, rec.Bottom)
      path.CloseFigure()

      Dim br As SolidBrush = New SolidBrush(m_owner.GraphColour)

      iCanvas.Graphics.FillPath(br, path)
      iCanvas.Graphics.DrawPath(System.Drawing.Pens.Black, path)

      path.Dispose()
      br.Dispose()

      Dim frm As StringFormat = New StringFormat
      frm.Alignment = StringAlignment.Center
      frm.LineAlignment = StringAlignment.Center

      For i = 0 To textlist.Count - 1
        iCanvas.Graphics.DrawString(textlist(i), GH_FontServer.Small, Brushes.Black, reclist(i), frm)
      Next

      frm.Dispose()

      ' A 3-pixel tick marks the right edge of each bar that had nonzero width.
      For Each xi As Integer In deflist
        iCanvas.Graphics.DrawLine(System.Drawing.Pens.Black, xi, rec.Bottom - 3, xi, rec.Bottom)
      Next
    End Sub
    Protected Sub RenderPercentLines(ByVal iCanvas As GH_Canvas, ByVal rec As Rectangle, ByVal series() As Double)
      Dim pen As System.Drawing.Pen = New System.Drawing.Pen(Color.FromArgb(100, Color.Black))
      pen.DashPattern = New Single() {2.0F, 2.0F}

      Dim draw_capsule_divs As Boolean = Not (Me.DrawSimpleGraph())
      ' Labels are also hidden below zoom 0.5, even on a full-size graph.
      If (iCanvas.Viewport.Zoom < 0.5F) Then draw_capsule_divs = False

      Dim index As Integer
      For index = 0 To series.GetUpperBound(0)
        ' Each grid line sits at its share of the top value, so the last line always lands on
        ' rec.Top.
        Dim factor As Double = series(index) / series(series.Length - 1)
        Dim deflection As Integer = Convert.ToInt32(rec.Bottom - factor * rec.Height)
        iCanvas.Graphics.DrawLine(pen, rec.Left, deflection, rec.Right, deflection)

        If (draw_capsule_divs = True) Then
          ' For example, a tick of 0.025 is shown as "2.5%".
          Dim s As String = String.Format("{0}%", Math.Round((series(index) * (100)), 1))
          Dim sz As Size = GH_FontServer.MeasureString(s, GH_FontServer.Small)
          ' Labels are right-aligned against the graph's left edge and kept from rising above the
          ' content box's top.
          iCanvas.Graphics.DrawString(s, GH_FontServer.Small, Brushes.Black, rec.Left - sz.Width, Math.Max(deflection - 0.5F * sz.Height, m_contentbox.Top))
        End If
      Next

      If (draw_capsule_divs = True) Then
        Dim s As String
        Dim sz As Size

        ' The first bar's minimum is shown at bottom left and the last bar's maximum at bottom
        ' right. A formatted string longer than 10 characters falls back to plain ToString.
        s = String.Format("{0:0.0####}", System.Math.Round(m_owner.Bars(0).m_min, 4))
        If (s.Length > 10) Then s = System.Math.Round(m_owner.Bars(0).m_min, 4).ToString
        sz = GH_FontServer.MeasureString(s, GH_FontServer.Small)
        iCanvas.Graphics.DrawString(s, GH_FontServer.Small, Brushes.Black, rec.Left, rec.Bottom + 2)

        s = String.Format("{0:0.0####}", System.Math.Round(Me.m_owner.Bars(m_owner.Bars.Count - 1).m_max, 4))
        If (s.Length > 10) Then s = System.Math.Round(m_owner.Bars(m_owner.Bars.Count - 1).m_max, 4).ToString
        sz = GH_FontServer.MeasureString(s, GH_FontServer.Small)
        iCanvas.Graphics.DrawString(s, GH_FontServer.Small, Brushes.Black, rec.Right - sz.Width, rec.Bottom + 2)
      End If

      pen.Dispose()
    End Sub

#End Region

  End Class


End Namespace
