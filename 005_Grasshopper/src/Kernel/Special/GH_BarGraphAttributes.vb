' Draws a resizable bar graph on the canvas for its GH_BarGraph owner, using the owner's Bars,
' counts and colour. Render is the entry point. It draws the base capsule, shrinks Bounds to
' GraphBounds and trims axis margins with GraphRectangle. It then picks a tick scale with
' SolveScaleSeries and draws the fill, the stepped bar outline, the dashed percent lines and the
' frame, in that order. SolveScaleSeries passes a factor to RenderGraphBars and a tick list to
' RenderPercentLines, so the bars and the lines share one vertical scale. Most layers take their
' alpha from the canvas zoom fades and are skipped when nearly transparent.
Imports System.Drawing.Drawing2D

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Special

  Public Class GH_BarGraphAttributes
    Inherits GH_ResizableAttributes(Of GH_BarGraph)

    Public Sub New(ByVal owner As GH_BarGraph)
      MyBase.New(owner)
      ' The starting size of 150 by 150 is above the 100-pixel threshold, so a new graph shows its
      ' axis labels.
      Bounds = New Rectangle(0, 0, 150, 150)
    End Sub

#Region "Large Graph"
    Public Overrides ReadOnly Property PathName As String
      Get
        Return "BarGraph"
      End Get
    End Property

    Protected Overrides Sub Layout()
      ' Keeps the current size but snaps the location to Pivot, then raises either dimension that
      ' is below the 50 by 50 minimum.
      Dim rec As RectangleF = GH_Convert.ToRectangle(Bounds)
      rec.Location = Pivot
      If rec.Width < MinimumSize.Width Then rec.Width = CSng(MinimumSize.Width)
      If rec.Height < MinimumSize.Height Then rec.Height = CSng(MinimumSize.Height)
      Bounds = rec
    End Sub

    ''' <summary>
    ''' The inset of 6 on each side equals SizingBorders, so the plot stays clear of the resize
    ''' grips; bounds of 150 by 150 give a 138 by 138 area.
    ''' </summary>
    Private ReadOnly Property GraphBounds As RectangleF
      Get
        Dim pnl As RectangleF = Bounds
        pnl.Inflate(-6, -6)
        Return pnl
      End Get
    End Property

    Protected Overrides ReadOnly Property MinimumSize As Size
      Get
        Return New Size(50, 50)
      End Get
    End Property

    Protected Overrides ReadOnly Property SizingBorders As Padding
      Get
        Return New Padding(6)
      End Get
    End Property

    ''' <summary>
    ''' Wires are drawn only in the Wires channel and everything else in the Objects channel, which
    ''' is skipped when Bounds, grown by a margin of 10, is off screen.
    ''' </summary>
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      If channel = GH_CanvasChannel.Wires Then
        If Owner.SourceCount > 0 Then RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)
      End If

      If channel = GH_CanvasChannel.Objects Then
        If canvas.Viewport.IsVisible(Bounds, 10) = False Then Return

        'Base box
        Dim container As GH_Capsule = Nothing
        If Owner.RuntimeMessageLevel = GH_RuntimeMessageLevel.Error Then
          container = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Error, 5, 30)
        Else
          container = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Hidden, 5, 30)
        End If
        container.SetJaggedEdges(False, True)
        container.AddInputGrip(InputGrip)
        container.Render(graphics, Selected, Owner.Locked, True)
        container.Dispose()

        canvas.SetSmartTextRenderingHint()

        'General Background
        Dim rec As Rectangle = GH_Convert.ToRectangle(GraphBounds)
        ' gen is the plot area inside the label margins, while rec stays the full area used for
        ' the fill, the no-data message and the outline.
        Dim gen As Rectangle = GraphRectangle(rec)

        RenderAreaFill(canvas, rec)

        'Now the actual graph
        If (Owner.Bars IsNot Nothing) AndAlso (Owner.Bars.Count > 0) Then
          ' SolveScaleSeries overwrites this; when it returns Nothing, for example when there is
          ' no volatile data, only the fill and the outline are drawn.
          Dim factor As Double = 1.0
          Dim series As Double() = SolveScaleSeries(gen, factor)
          If series IsNot Nothing Then
            RenderGraphBars(canvas, gen, factor)
            RenderPercentLines(canvas, gen, series)
          End If
        Else
          Dim noDataBrush As New SolidBrush(Color.FromArgb(GH_Canvas.ZoomFadeLow, Color.Black))
          canvas.Graphics.DrawString("Bar graph contains no data…", GH_FontServer.ConsoleAdjusted, noDataBrush, rec, GH_TextRenderingConstants.CenterCenter)
          noDataBrush.Dispose()
        End If

        ' The outline comes last so its frame and shadow sit over the bars.
        RenderAreaOutline(canvas, rec)
      End If
    End Sub

    ''' <summary>
    ''' If either side is below 100 pixels, the compact layout is used: no label margins and no
    ''' percent or min/max labels.
    ''' </summary>
    Private Function DrawSimpleGraph() As Boolean
      If Bounds.Width < 100.0F Then Return True
      If Bounds.Height < 100.0F Then Return True
      Return False
    End Function

    ''' <summary>
    ''' Reserves 24 pixels on the left for percent labels, 5 at the top, and 20 at the bottom for
    ''' the min/max labels. A 138-square area at (6,6) becomes x 30, y 11, 114 wide and 113 high.
    ''' </summary>
    Private Function GraphRectangle(ByVal base As Rectangle) As Rectangle
      If DrawSimpleGraph() Then Return base

      base.Width = base.Width - 24
      base.X = base.X + 24

      base.Height = base.Height - 25
      base.Y = base.Y + 5
      Return base
    End Function

    ''' <summary>
    ''' mp is the share of all volatile values that fall in the tallest bar, and factor is mp
    ''' divided by the top of the chosen scale. Example: 27 of 100 values gives mp 0.27, the scale
    ''' {0, 0.1, 0.2, 0.3} and factor 0.9, so RenderGraphBars multiplies every bar height by 0.9. A
    ''' negative MaxBarIndex or a zero count returns Nothing with factor 1.
    ''' </summary>
    Private Function SolveScaleSeries(ByVal rec As Rectangle, ByRef factor As Double) As Double()
      Dim bar As Integer = Owner.MaxBarIndex
      If bar < 0 Then
        factor = 1.0
        Return Nothing
      End If

      Dim vdc As Integer = Owner.VolatileDataCount
      If vdc <= 0 Then
        factor = 1.0
        Return Nothing
      End If

      Dim mp As Double = CDbl(Owner.Bars(bar).m_count) / CDbl(vdc)
      Dim scale As Double() = ScaleSeries(mp)
      factor = mp / scale(scale.Length - 1)
      Return scale
    End Function

    ''' <summary>
    ''' Returns the first tick list, checked in ascending order, whose last entry is at least x, so
    ''' the top tick is the smallest listed bound that covers x; values above 0.9 get quarters up to
    ''' 1. Every list starts at 0 and ends above 0, and that last entry is the divisor in
    ''' SolveScaleSeries and RenderPercentLines.
    ''' </summary>
    Private Function ScaleSeries(ByVal x As Double) As Double()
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

    Protected Sub RenderAreaFill(ByVal canvas As GH_Canvas, ByVal rec As Rectangle)
      ' Alpha reaches 100 when ZoomFadeLow is 255; a fade of 10 gives 4, and the fill is skipped.
      Dim f As Integer = Convert.ToInt32(100.0 * GH_Canvas.ZoomFadeLow / 255.0)
      If f < 5 Then Return

      Dim white As New SolidBrush(Color.FromArgb(f, Color.White))
      canvas.Graphics.FillRectangle(white, rec)
      white.Dispose()
    End Sub

    Protected Sub RenderAreaOutline(ByVal canvas As GH_Canvas, ByVal rec As Rectangle)
      'Render Shadow
      Dim shade As Integer = Convert.ToInt32(50.0 * GH_Canvas.ZoomFadeLow / 255.0)
      ' The shadow alpha runs up to 50 at full fade.
      If shade > 5 Then
        GH_GraphicsUtil.ShadowRectangle(canvas.Graphics, rec, 10, shade)
      End If

      Dim black As New Pen(Color.FromArgb(GH_Canvas.ZoomFadeLow, Color.Black))
      canvas.Graphics.DrawRectangle(black, rec)
      black.Dispose()
    End Sub

    ''' <summary>
    ''' Builds one closed stepped outline rather than separate rectangles. Starting at the
    ''' bottom-left, each bar adds a vertical line from the previous height to its own height at its
    ''' left edge, then a horizontal line to its right edge. Right edges come from (i + 1) times
    ''' width over count, rounded, so rounding never accumulates; 3 bars over 100 pixels end at +33,
    ''' +67 and +100.
    ''' </summary>
    Protected Sub RenderGraphBars(ByVal canvas As GH_Canvas, ByVal rec As Rectangle, ByVal factor As Double)
      Dim path As New GraphicsPath()
      Dim bott As Integer = rec.Bottom
      Dim left As Integer = rec.Left
      Dim midd As Single = 0.5F * (rec.Top + rec.Bottom)

      Dim ticks As New List(Of Integer)(100)
      Dim words As New List(Of String)(100)
      Dim wordboxes As New List(Of RectangleF)(100)
      Dim reg_fade As Integer = GH_Canvas.ZoomFadeLow

      For i As Integer = 0 To Owner.Bars.Count - 1
        Dim lnt As Integer = rec.Left + Convert.ToInt32((i + 1) * (CDbl(rec.Width) / CDbl(Owner.Bars.Count)))
        Dim lnp As Integer = rec.Bottom - Convert.ToInt32(Owner.Bars(i).m_percent * rec.Height * factor)

        ' When heights are equal the vertical line is skipped, so neighbouring bars with the same
        ' count merge into one flat run.
        If lnp <> bott Then path.AddLine(left, bott, left, lnp)
        ' A bar that rounds to zero width adds no segment, tick or label, but bott still takes its
        ' height, so the next vertical line starts from it.
        If lnt <> left Then
          path.AddLine(left, lnp, lnt, lnp)
          ticks.Add(lnt)

          Dim word As String = Owner.Bars(i).m_count.ToString()
          Dim wordsize As SizeF = canvas.Graphics.MeasureString(word, GH_FontServer.ConsoleSmallAdjusted)

          ' A count is drawn only when its text fits inside the bar's width.
          If wordsize.Width < lnt - left Then
            words.Add(word)
            ' Screen y grows downward, so lnp below midd means a short bar: its label sits above
            ' the bar top, while taller bars get the label just inside, below the top.
            If lnp > midd Then
              wordboxes.Add(New RectangleF(left, lnp - wordsize.Height, lnt - left, wordsize.Height))
            Else
              wordboxes.Add(New RectangleF(left, lnp, lnt - left, wordsize.Height))
            End If
          End If

          left = lnt
        End If

        bott = lnp
      Next
      ' Drops from the last bar's height back to the bottom at the right edge; CloseFigure then
      ' joins the bottom back to the start.
      If bott <> rec.Bottom Then path.AddLine(rec.Right, bott, rec.Right, rec.Bottom)

      path.CloseFigure()
      Dim graphBrush As New SolidBrush(Owner.GraphColour)
      canvas.Graphics.FillPath(graphBrush, path)
      canvas.Graphics.DrawPath(Pens.Black, path)

      path.Dispose()
      graphBrush.Dispose()

      'Render the bar count.
      If reg_fade > 5 Then
        ' Counts and 3-pixel ticks at bar boundaries are drawn only when ZoomFadeLow exceeds 5,
        ' while the bar fill and black outline above are drawn at any fade.
        Dim black As New SolidBrush(Color.FromArgb(reg_fade, Color.Black))
        Dim tickPen As New Pen(Color.FromArgb(reg_fade, Color.Black))

        For i As Integer = 0 To words.Count - 1
          canvas.Graphics.DrawString(words(i), GH_FontServer.ConsoleSmallAdjusted, black, wordboxes(i), GH_TextRenderingConstants.CenterCenter)
        Next
        For Each iter As Integer In ticks
          canvas.Graphics.DrawLine(tickPen, iter, rec.Bottom - 3, iter, rec.Bottom)
        Next

        black.Dispose()
        tickPen.Dispose()
      End If
    End Sub

    ''' <summary>
    ''' Draws one dashed line per tick, at the tick's fraction of the top tick times the height.
    ''' With {0, 0.1, 0.2, 0.3}, a bottom of 124 and a height of 113, the 0.2 line lands at 124 -
    ''' 75.3, rounded to 49.
    ''' </summary>
    Protected Sub RenderPercentLines(ByVal canvas As GH_Canvas, ByVal rec As Rectangle, ByVal series As Double())
      Dim fade As Integer = Convert.ToInt32(100.0 * GH_Canvas.ZoomFadeMedium / 255.0)
      If fade < 5 Then Return
      Dim penc As New Pen(Color.FromArgb(fade, Color.Black))
      penc.DashPattern = New Single() {2.0F, 2.0F}

      Dim cblc As New SolidBrush(Color.FromArgb(fade, Color.Black))

      Dim showLabels As Boolean = Not DrawSimpleGraph()
      ' Labels are also dropped when zoomed below half size; the lines are still drawn.
      If canvas.Viewport.Zoom < 0.5F Then showLabels = False

      For i As Integer = 0 To series.GetUpperBound(0)
        Dim v As Double = series(i) / series(series.Length - 1)

        Dim y As Integer = Convert.ToInt32(rec.Bottom - (v * rec.Height))
        canvas.Graphics.DrawLine(penc, rec.Left, y, rec.Right, y)

        If showLabels = False Then Continue For

        Dim text As String = String.Format("{0}%", Math.Round(series(i) * 100, 1))
        Dim bx As SizeF = GH_FontServer.MeasureString(text, GH_FontServer.ConsoleSmallAdjusted)
        ' Percent labels are right-aligned against the plot's left edge and centred on their line,
        ' but never placed above Bounds.Top.
        canvas.Graphics.DrawString(text, GH_FontServer.ConsoleSmallAdjusted, cblc, rec.Left - bx.Width, Math.Max((y - (bx.Height * 0.5F)), Bounds.Top))
      Next

      ' The early exit must also dispose the brush and the pen.
      If showLabels = False Then
        cblc.Dispose()
        penc.Dispose()
        Return
      End If

      ' The first bar's minimum goes under the bottom-left and the last bar's maximum under the
      ' bottom-right, rounded to 4 decimals with at least one shown. Text longer than 10
      ' characters falls back to the default ToString, which switches to exponent notation for
      ' very large magnitudes.
      Dim label As String = String.Format("{0:0.0####}", Math.Round(Owner.Bars(0).m_min, 4))
      If label.Length > 10 Then label = Math.Round(Owner.Bars(0).m_min, 4).ToString()

      canvas.Graphics.DrawString(label, GH_FontServer.ConsoleSmallAdjusted, cblc, rec.Left, rec.Bottom + 2)

      label = String.Format("{0:0.0####}", Math.Round(Owner.Bars(Owner.Bars.Count - 1).m_max, 4))
      If label.Length > 10 Then label = Math.Round(Owner.Bars(Owner.Bars.Count - 1).m_max, 4).ToString()

      Dim bxs As SizeF = GH_FontServer.MeasureString(label, GH_FontServer.ConsoleSmallAdjusted)
      canvas.Graphics.DrawString(label, GH_FontServer.ConsoleSmallAdjusted, cblc, rec.Right - bxs.Width, rec.Bottom + 2)

      cblc.Dispose()
      penc.Dispose()
    End Sub
#End Region
  End Class
End Namespace
