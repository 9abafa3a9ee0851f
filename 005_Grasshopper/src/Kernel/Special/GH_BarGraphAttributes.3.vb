' Draws a resizable histogram-style bar graph on the canvas for a GH_BarGraph owner. In the wires
' channel it draws incoming wires. In the objects channel it skips drawing when off screen, then
' draws the capsule and area fill, and then either the bars with dashed percent gridlines or a "no
' data" message, with the outline last. SolveScaleSeries uses the tallest bar's share of the data
' count to pick a tick series from ScaleSeries, plus a factor that places the bars against that
' series. Alpha for fills, labels and lines comes from the canvas zoom fade values.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI.Canvas
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports System.Collections.Generic
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices

Namespace Grasshopper.Kernel.Special
  Public Class GH_BarGraphAttributes
    Inherits GH_ResizableAttributes(Of GH_BarGraph)

    ''' <summary>
    ''' Starts at 150x150 pixels; Layout later enforces the 50x50 minimum.
    ''' </summary>
    Public Sub New(owner As GH_BarGraph)
      MyBase.New(owner)
      Bounds = New Rectangle(0, 0, 150, 150)
    End Sub

    Public Overrides ReadOnly Property PathName As String
      Get
        Return "BarGraph"
      End Get
    End Property

    ''' <summary>
    ''' Moves the box to Pivot and keeps its current size, growing either side up to MinimumSize;
    ''' for example 30x80 becomes 50x80.
    ''' </summary>
    Protected Overrides Sub Layout()
      Dim rec As RectangleF = GH_Convert.ToRectangle(Bounds)
      rec.Location = Pivot
      If rec.Width < MinimumSize.Width Then rec.Width = MinimumSize.Width
      If rec.Height < MinimumSize.Height Then rec.Height = MinimumSize.Height
      Bounds = rec
    End Sub

    ''' <summary>
    ''' Bounds shrunk by 6 pixels on every side, matching the 6 pixel sizing border, so a 150x150
    ''' box gives a 138x138 graph area.
    ''' </summary>
    Private ReadOnly Property GraphBounds() As RectangleF
      Get
        Dim graph = Bounds
        graph.Inflate(-6, -6)
        Return graph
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

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      ' Wires are drawn only when the graph has at least one source.
      If channel = GH_CanvasChannel.Wires AndAlso Owner.SourceCount > 0 Then
        RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)
      End If

      If channel = GH_CanvasChannel.Objects Then
        Dim viewport = canvas.Viewport
        ' The 10 pixel margin lets an object just outside the visible area still be drawn.
        If Not viewport.IsVisible(Bounds, 10) Then
          Return
        End If

        ' Uses the Error palette when the owner carries error messages, and the Hidden palette
        ' otherwise.
        Dim capsule As GH_Capsule = Nothing
        If Owner.RuntimeMessageLevel = GH_RuntimeMessageLevel.Error Then
          capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Error, 5, 30)
        Else
          capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Hidden, 5, 30)
        End If

        capsule.AddInputGrip(InputGrip)
        capsule.Render(graphics, Selected, Owner.Locked, True)
        capsule.Dispose()

        ' Crisp text is used only at exactly 100% zoom; any other zoom uses smooth text.
        If canvas.Viewport.Zoom = 1.0F Then
          graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
        Else
          graphics.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
        End If

        Dim recGraph As Rectangle = GH_Convert.ToRectangle(GraphBounds)
        Dim recPlot = GraphRectangle(recGraph)

        RenderAreaFill(canvas, recGraph)

        ' With bars present, nothing but the fill and outline is drawn if SolveScaleSeries returns
        ' Nothing, that is when MaxBarIndex is negative or the data count is zero or less.
        If Owner.Bars IsNot Nothing AndAlso Owner.Bars.Count > 0 Then
          Dim factor As Double = 1.0
          Dim scale As Double() = SolveScaleSeries(recPlot, factor)

          If scale IsNot Nothing Then
            RenderGraphBars(canvas, recPlot, factor)
            RenderPercentLines(canvas, recPlot, scale)
          End If
        Else
          Dim font = GH_FontServer.Script
          Dim transparent = Color.FromArgb(GH_Canvas.ZoomFadeLow, Color.Black)
          Dim fillBrush As New SolidBrush(transparent)

          canvas.Graphics.DrawString("Bar graph contains no data…", font, fillBrush, recGraph, GH_TextRenderingConstants.CenterCenter)

          fillBrush.Dispose()
        End If

        ' The outline is drawn after the contents so it lies on top of the bars.
        RenderAreaOutline(canvas, recGraph)
      End If
    End Sub

    ''' <summary>
    ''' True when either side of Bounds is under 100 pixels. Small graphs then get no label margins
    ''' and no percent or range text.
    ''' </summary>
    Private Function DrawSimpleGraph() As Boolean
      If Bounds.Width < 100.0F Then Return True
      If Bounds.Height < 100.0F Then Return True
      Return False
    End Function
    Private Function GraphRectangle(ByVal base As Rectangle) As Rectangle
      If DrawSimpleGraph() Then
        Return base
      End If

      ' Leaves 24 pixels on the left for percent labels, 5 at the top and 20 at the bottom for the
      ' range labels, because the bottom edge moves up by 25 - 5 = 20.
      base.Width -= 24
      base.X += 24
      base.Height -= 25
      base.Y += 5
      Return base
    End Function

    ''' <summary>
    ''' fMax is the tallest bar's count divided by the data count. For 36 of 200 that is 0.18, which
    ''' selects the series ending at 0.2, so factor = 0.18 / 0.2 = 0.9. RenderGraphBars multiplies
    ''' m_percent by this factor, so a bar with m_percent 1 reaches the 0.18 position on that scale.
    ''' On failure, factor is reset to 1 and Nothing is returned.
    ''' </summary>
    Private Function SolveScaleSeries(rec As Rectangle, ByRef factor As Double) As Double()
      Dim bmax As Integer = Owner.MaxBarIndex
      If bmax < 0 Then
        factor = 1.0
        Return Nothing
      End If
      Dim dCount As Integer = Owner.VolatileDataCount
      If dCount <= 0 Then
        factor = 1.0
        Return Nothing
      End If

      Dim fMax As Double = CDbl(Owner.Bars(bmax).m_count) / CDbl(dCount)
      Dim scale As Double() = ScaleSeries(fMax)
      factor = fMax / scale(scale.Length - 1)
      Return scale
    End Function
    ''' <summary>
    ''' Returns the first tick series whose top value is at least x, so the top covers every x up to
    ''' 1. Any x above 0.9 gets 0 to 1 in quarters. Some series end in a shorter step; for example x
    ''' = 0.33 gives 0, 0.1, 0.2, 0.3, 0.35.
    ''' </summary>
    Private Function ScaleSeries(x As Double) As Double()
      If x <= 0.01 Then
        Return New Double() {0, 0.002, 0.004, 0.006, 0.008, 0.01}
      End If

      If x <= 0.02 Then
        Return New Double() {0, 0.005, 0.01, 0.015, 0.02}
      End If

      If x <= 0.03 Then
        Return New Double() {0, 0.01, 0.02, 0.03}
      End If

      If x <= 0.04 Then
        Return New Double() {0, 0.01, 0.02, 0.03, 0.04}
      End If

      If x <= 0.05 Then
        Return New Double() {0, 0.01, 0.02, 0.03, 0.04, 0.05}
      End If

      If x <= 0.06 Then
        Return New Double() {0, 0.02, 0.04, 0.06}
      End If

      If x <= 0.07 Then
        Return New Double() {0, 0.02, 0.04, 0.06, 0.07}
      End If

      If x <= 0.08 Then
        Return New Double() {0, 0.02, 0.04, 0.06, 0.08}
      End If

      If x <= 0.09 Then
        Return New Double() {0, 0.025, 0.05, 0.075, 0.09}
      End If

      If x <= 0.1 Then
        Return New Double() {0, 0.025, 0.05, 0.075, 0.1}
      End If

      If x <= 0.15 Then
        Return New Double() {0, 0.05, 0.1, 0.15}
      End If

      If x <= 0.2 Then
        Return New Double() {0, 0.05, 0.1, 0.15, 0.2}
      End If

      If x <= 0.25 Then
        Return New Double() {0, 0.05, 0.1, 0.15, 0.2, 0.25}
      End If

      If x <= 0.3 Then
        Return New Double() {0, 0.1, 0.2, 0.3}
      End If

      If x <= 0.35 Then
        Return New Double() {0, 0.1, 0.2, 0.3, 0.35}
      End If

      If x <= 0.4 Then
        Return New Double() {0, 0.1, 0.2, 0.3, 0.4}
      End If

      If x <= 0.5 Then
        Return New Double() {0, 0.1, 0.2, 0.3, 0.4, 0.5}
      End If

      If x <= 0.6 Then
        Return New Double() {0, 0.2, 0.4, 0.6}
      End If

      If x <= 0.7 Then
        Return New Double() {0, 0.2, 0.4, 0.6, 0.7}
      End If

      If x <= 0.8 Then
        Return New Double() {0, 0.2, 0.4, 0.6, 0.8}
      End If

      If x <= 0.9 Then
        Return New Double() {0, 0.2, 0.4, 0.6, 0.8, 0.9}
      End If

      Return New Double() {0, 0.25, 0.5, 0.75, 1.0}
    End Function

    ''' <summary>
    ''' Maps ZoomFadeLow from 0-255 to an alpha of 0-100. 255 gives 100, 12 gives 5, and 11 or less
    ''' gives under 5, which skips the fill.
    ''' </summary>
    Protected Sub RenderAreaFill(canvas As GH_Canvas, rec As Rectangle)
      Dim level As Integer = System.Convert.ToInt32((100.0R * CInt(GH_Canvas.ZoomFadeLow)) / 255.0R)
      If level < 5 Then Return

      Dim brush As New SolidBrush(Color.FromArgb(level, Color.White))

      canvas.Graphics.FillRectangle(brush, rec)

      brush.Dispose()
    End Sub
    ''' <summary>
    ''' The shadow is drawn only when the fade is above 5, with strength scaled to 0-50; for example
    ''' 128 gives 25. The outline is always drawn, using the raw fade value as alpha.
    ''' </summary>
    Protected Sub RenderAreaOutline(canvas As GH_Canvas, rec As Rectangle)
      Dim level As Integer = CInt(GH_Canvas.ZoomFadeLow)
      If level > 5 Then
        level = Convert.ToInt32(50 * level / 255.0)
        GH_GraphicsUtil.ShadowRectangle(canvas.Graphics, rec, 10, level)
      End If

      Dim pen As New Pen(Color.FromArgb(GH_Canvas.ZoomFadeLow, Color.Black))

      canvas.Graphics.DrawRectangle(pen, rec)

      pen.Dispose()
    End Sub
    ''' <summary>
    ''' Builds one closed path that steps across the plot: a vertical line at each bar's left edge
    ''' up to its height, then a horizontal line to its right edge. Right edges come from rounding
    ''' (i + 1) * width / count, which spreads leftover pixels; a width of 100 with 3 bars gives
    ''' edges at 33, 67 and 100.
    ''' </summary>
    Protected Sub RenderGraphBars(canvas As GH_Canvas, rec As Rectangle, factor As Double)
      Dim path As New GraphicsPath()
      Dim anchor As Integer = rec.Bottom
      Dim lastX As Integer = rec.Left
      Dim half As Single = 0.5F * (rec.Top + rec.Bottom)
      Dim xlist As New List(Of Integer)(100)
      Dim labels As New List(Of String)(100)
      Dim rects As New List(Of RectangleF)(100)
      Dim cutoff As Integer = GH_Canvas.ZoomFadeLow
      Dim i As Integer
      For i = 0 To Owner.Bars.Count - 1
        Dim newX As Integer = rec.Left + Convert.ToInt32((i + 1) * (rec.Width / CDbl(Owner.Bars.Count)))
        Dim newY As Integer = rec.Bottom - System.Convert.ToInt32(Owner.Bars(i).m_percent * rec.Height * factor)
        ' Skips zero-length verticals when a bar has the same height as the one before it.
        If newY <> anchor Then
          path.AddLine(lastX, anchor, lastX, newY)
        End If

        ' A bar so narrow that its right edge rounds onto lastX gets no horizontal line, tick or
        ' label, and lastX stays put. Anchor still takes its height, so the next vertical starts
        ' there.
        If newX <> lastX Then
          path.AddLine(lastX, newY, newX, newY)
          xlist.Add(newX)

          Dim number As String = Owner.Bars(i).m_count.ToString()
          Dim size As SizeF = canvas.Graphics.MeasureString(number, GH_FontServer.Small)

          ' A count label is kept only if it fits within the bar width. It sits above the bar top
          ' when that top is in the lower half of the plot, and just below the top otherwise.
          ' Labels and rects are added in pairs, so their indices match.
          If size.Width < (newX - lastX) Then
            labels.Add(number)
            If newY > half Then
              rects.Add(New RectangleF(lastX, newY - size.Height, newX - lastX, size.Height))
            Else
              rects.Add(New RectangleF(lastX, newY, newX - lastX, size.Height))
            End If
          End If

          lastX = newX
        End If

        anchor = newY
      Next i

      ' Drops back to the baseline at the right edge, so that CloseFigure closes the outline along
      ' the bottom.
      If anchor <> rec.Bottom Then
        path.AddLine(rec.Right, anchor, rec.Right, rec.Bottom)
      End If

      path.CloseFigure()

      Dim fillBrush As New SolidBrush(Owner.GraphColour)

      canvas.Graphics.FillPath(fillBrush, path)
      canvas.Graphics.DrawPath(Pens.Black, path)
      path.Dispose()
      fillBrush.Dispose()

      ' Count labels and the 3 pixel tick marks at bar edges are drawn only when the low zoom fade
      ' is above 5.
      If cutoff > 5 Then

        Dim textBrush As New SolidBrush(Color.FromArgb(CInt(cutoff), Color.Black))
        Dim penLines As New Pen(Color.FromArgb(CInt(cutoff), Color.Black))

        Dim j As Integer
        For j = 0 To labels.Count - 1
          canvas.Graphics.DrawString(labels(j), GH_FontServer.Small, textBrush, rects(j), GH_TextRenderingConstants.CenterCenter)
        Next

        Dim x As Integer
        For Each x In xlist
          canvas.Graphics.DrawLine(penLines, x, rec.Bottom - 3, x, rec.Bottom)
        Next

        textBrush.Dispose()
        penLines.Dispose()

      End If
    End Sub
    ''' <summary>
    ''' Uses the same 0-100 alpha mapping as the area fill, but driven by ZoomFadeMedium.
    ''' </summary>
    Protected Sub RenderPercentLines(canvas As GH_Canvas, rec As Rectangle, series As Double())
      Dim level As Integer = System.Convert.ToInt32((100.0R * CInt(GH_Canvas.ZoomFadeMedium)) / 255.0R)
      If level < 5 Then Return

      Dim penLines As New Pen(Color.FromArgb(level, Color.Black))
      With penLines
        .DashPattern = New Single() {2, 2}
      End With

      Dim textBrush As New SolidBrush(Color.FromArgb(level, Color.Black))
      ' Percent and range text is dropped for small graphs and below 50% zoom; the dashed lines
      ' are still drawn.
      Dim drawText As Boolean = Not DrawSimpleGraph()

      If canvas.Viewport.Zoom < 0.5F Then
        drawText = False
      End If

      Dim i As Integer = 0
      Do While i <= series.GetUpperBound(0)
        ' Each line is placed by its value's share of the series top; with series 0, 0.05, 0.1,
        ' 0.15, the 0.1 line sits two thirds of the way up.
        Dim fPercent As Double = series(i) / series(series.Length - 1)
        Dim pixelY As Integer = Convert.ToInt32(rec.Bottom - (fPercent * rec.Height))
        canvas.Graphics.DrawLine(penLines, rec.Left, pixelY, rec.Right, pixelY)
        If drawText Then
          ' Values are shown as percentages rounded to one decimal; 0.002 becomes "0.2%". The text
          ' goes into the left margin and is clamped so it never rises above Bounds.Top.
          Dim percent As String = (Math.Round(series(i) * 100.0, 1)).ToString & "%"
          Dim size As Size = GH_FontServer.MeasureString(percent, GH_FontServer.Small)
          canvas.Graphics.DrawString(percent, GH_FontServer.Small, textBrush, CSng(rec.Left) - size.Width, Math.Max(CSng(pixelY) - (0.5F * size.Height), Bounds.Top))
        End If
        i += 1
      Loop

      If drawText Then

        ' The first bar's m_min is drawn at bottom-left and the last bar's m_max at bottom-right.
        ' Both are rounded to 4 decimals and fall back to plain ToString if the formatted text is
        ' longer than 10 characters.
        Dim label As String = String.Format("{0:0.0####}", Math.Round(Owner.Bars(0).m_min, 4))
        If label.Length > 10 Then label = Math.Round(Owner.Bars(0).m_min, 4).ToString()

        Dim size As Size = GH_FontServer.MeasureString(label, GH_FontServer.Small)
        canvas.Graphics.DrawString(label, GH_FontServer.Small, textBrush, CSng(rec.Left), CSng(rec.Bottom + 2))

        label = String.Format("{0:0.0####}", Math.Round(Owner.Bars(Owner.Bars.Count - 1).m_max, 4))
        If label.Length > 10 Then label = Math.Round(Owner.Bars(Owner.Bars.Count - 1).m_max, 4).ToString()
        size = GH_FontServer.MeasureString(label, GH_FontServer.Small)
        canvas.Graphics.DrawString(label, GH_FontServer.Small, textBrush, CSng(rec.Right) - size.Width, CSng(rec.Bottom + 2))

      End If

      penLines.Dispose()
      textBrush.Dispose()
    End Sub

  End Class
End Namespace
