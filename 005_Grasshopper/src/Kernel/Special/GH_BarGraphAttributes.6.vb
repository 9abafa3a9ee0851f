' Lays out and paints a resizable bar-graph object, drawing the owner's bars as one filled stepped
' outline under dashed percentage gridlines. Layout_Internal keeps the box at least 50 by 50 and
' insets the content by the 6-pixel sizing border. ExpireLayout_Internal drops the cached capsule;
' Render_Internal expects Render_CreateUIObjects to have rebuilt it, and asserts and skips object
' drawing otherwise. SolveScaleSeries picks the gridline values and a scale factor that
' RenderGraphBars and RenderPercentLines share. GraphRectangle and DrawSimpleGraph decide whether
' margins for axis labels are reserved.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data

Namespace Grasshopper.Kernel.Special

Public Class GH_BarGraphAttributes
  Inherits GH_ResizableAttributes(Of GH_BarGraph)

    ''' <summary>
    ''' Starts as a 150 by 150 box at the origin; Layout_Internal later moves it to Pivot and
    ''' enforces the minimum size.
    ''' </summary>
    Public Sub New(ByVal nOwner As GH_BarGraph)
        MyBase.New(nOwner)
        m_boundingbox = New Rectangle(0, 0, 150, 150)
        m_contentbox = m_boundingbox
    End Sub

#Region "Custom Methods"

    Public Overrides ReadOnly Property PathName() As String
        Get
            Return "BarGraph"
        End Get
    End Property

    ''' <summary>
    ''' Rounds the box, moves it to Pivot and raises any side below 50 to 50. It then insets the
    ''' content by 6 on each side, matching SizingBorders, so a 50 by 50 box gives 38 by 38 content.
    ''' </summary>
    Protected Overrides Sub Layout_Internal()

        'Round and clamp
        m_boundingbox = GH_Convert.ToRectangle(m_boundingbox)
        m_boundingbox.Location = Pivot

        'Set ContentBox minimum width and height.
        If (m_boundingbox.Width < Me.MinimumSize.Width) Then m_boundingbox.Width = MinimumSize.Width
        If (m_boundingbox.Height < Me.MinimumSize.Height) Then m_boundingbox.Height = MinimumSize.Height

        'Adjust the content box.
        m_contentbox = m_boundingbox
        m_contentbox.Inflate(-6, -6)

    End Sub
    ''' <summary>
    ''' Clearing the capsule makes Render_CreateUIObjects rebuild it with the new bounds and the
    ''' current error state.
    ''' </summary>
    Protected Overrides Sub ExpireLayout_Internal()
        r_graphbox = Nothing
    End Sub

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

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
        Return GH_ObjectResponse.Ignore
    End Function

#End Region

#Region "Render Methods"

    ''' <summary>
    ''' Cached background capsule; Nothing means it must be built again before drawing.
    ''' </summary>
    Private r_graphbox As GH_Capsule
    Protected Overloads Overrides Sub Render_CreateUIObjects(ByVal iCanvas As GH_Canvas)

        ' The capsule is built only while the cache is empty, so the palette chosen here stays
        ' until the layout is expired.
        If (r_graphbox Is Nothing) Then

            If (m_owner.RuntimeMessageLevel = GH_RuntimeMessageLevel.Error) Then
                r_graphbox = New GH_Capsule(m_boundingbox, GH_Palette.Error, 30, 5)
            Else
                r_graphbox = New GH_Capsule(m_boundingbox, GH_Palette.Hidden, 30, 5)
            End If

            r_graphbox.AddInputGrip(InputGrip.Y)
            r_graphbox.AddOutputGrip(OutputGrip.Y)

        End If

    End Sub
    Protected Overrides Sub Render_Internal(ByVal iCanvas As Canvas.GH_Canvas, ByVal iChannel As Canvas.GH_CanvasChannel)

        ' Connections are drawn only on the wire channel and only when the owner has sources.
        If (iChannel = GH_CanvasChannel.Wires) Then
            If (m_owner.SourceCount > 0) Then
                RenderConnections(iCanvas.Painter, m_owner.Sources)
            End If
        End If

        If (iChannel = GH_CanvasChannel.Objects) Then

            ' Without a capsule the whole object channel is skipped after the assertion.
            If (r_graphbox Is Nothing) Then
                Global_Proc.ASSERT(New Guid("{2C446817-7D7F-48c6-A99C-741CEC3596D5}"), "Graphbox is null")
                Return
            End If
            r_graphbox.Render(iCanvas.Graphics, Selected, m_owner.Locked, m_owner.Hidden, False)

            'Set text rendering style.
            If (iCanvas.Viewport.Zoom = 1.0F) Then
                ' ClearType is used only at exactly 100% zoom; any other zoom uses anti-aliased
                ' text.
                iCanvas.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_ClearType
            Else
                iCanvas.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_AntiAlias
            End If

            Dim rec0 As Rectangle = GH_Convert.ToRectangle(m_contentbox)
            ' rec0 is the full content area, used for the fill, outline and empty message, while
            ' rec is the plot area inside any label margins.
            Dim rec As Rectangle = Me.GraphRectangle(rec0)

            ' Filling first and outlining last keeps the outline above the bars and gridlines.
            Me.RenderAreaFill(iCanvas, rec0)

            If (m_owner.Bars IsNot Nothing AndAlso m_owner.Bars.Count > 0) Then
                Dim factor As Double = 1.0
                ' A Nothing series, when there is no maximum bar index or no volatile data, leaves
                ' only the fill and outline visible.
                Dim series As Double() = Me.SolveScaleSeries(rec, factor)

                If (series IsNot Nothing) Then
                    Me.RenderGraphBars(iCanvas, rec, factor)
                    Me.RenderPercentLines(iCanvas, rec, series)
                End If
            ElseIf (iCanvas.Viewport.Zoom > 0.4F) Then
                ' The no-data message appears only above 40% zoom, centred in the content area and
                ' trimmed with an ellipsis.
                Dim format As New StringFormat()
                format.LineAlignment = StringAlignment.Center
                format.Alignment = StringAlignment.Center
                format.Trimming = StringTrimming.EllipsisCharacter

                Dim brush As New SolidBrush(Color.FromArgb(100, Color.Black))
                iCanvas.Graphics.DrawString("Bar graph contains no data…", GH_FontServer.Script, brush, rec0, format)
                brush.Dispose()
            End If

            Me.RenderAreaOutline(iCanvas, rec0)

        End If

    End Sub

    ''' <summary>
    ''' True when the content area is under 100 pixels in either direction. The default 150 by 150
    ''' box has 138 by 138 content, which gives the full graph with labels.
    ''' </summary>
    Public Function DrawSimpleGraph() As Boolean

        If (Me.m_contentbox.Width < 100) Then Return True
        If (Me.m_contentbox.Height < 100) Then Return True
        Return False

    End Function
    ''' <summary>
    ''' In full mode it reserves 24 pixels on the left for percent labels, 5 at the top and 20 at
    ''' the bottom for domain labels. For example, content at (6,6) sized 138 by 138 becomes a plot
    ''' at (30,11) sized 114 by 113.
    ''' </summary>
    Protected Function GraphRectangle(ByVal base As Rectangle) As Rectangle

        If (Me.DrawSimpleGraph) Then
            Return base
        End If

        base.Width -= 24
        base.X += 24
        base.Height -= 25
        base.Y += 5
        Return base

    End Function

    ''' <summary>
    ''' Takes the largest bar's share of all data as percent and gets rounded gridline values for
    ''' it. factor is percent divided by the top gridline: 33 of 100 values gives 0.33, series {0,
    ''' 0.1, 0.2, 0.3, 0.35}, and factor 0.33/0.35, about 0.943.
    ''' </summary>
    Protected Function SolveScaleSeries(ByVal rec As Rectangle, ByRef factor As Double) As Double()
        Dim max As Integer = m_owner.MaxBarIndex
        If (max < 0) Then
            factor = 1.0
            Return Nothing
        End If

        Dim datacount As Integer = m_owner.VolatileDataCount
        If (datacount <= 0) Then
            factor = 1.0
            Return Nothing
        End If

        Dim percent As Double = CDbl(m_owner.Bars(max).m_count) / CDbl(datacount)
        Dim series As Double() = Me.ScaleSeries(percent)

        factor = percent / series(series.Length - 1)
        Return series
    End Function
    ''' <summary>
    ''' Returns gridline values from 0 up to the first threshold not below x, with steps that vary
    ''' by range. x of 0.3 gives {0, 0.1, 0.2, 0.3}, and anything above 0.9 gives quarters up to 1.
    ''' Every array ends in a nonzero value, so the division in SolveScaleSeries never meets zero.
    ''' </summary>
    Protected Function ScaleSeries(ByVal x As Double) As Double()

        Dim arr As Double()
        If (x <= 0.01) Then
            arr = New Double() {0, 0.002, 0.004, 0.006, 0.008, 0.01}
            Return arr
        End If
        If (x <= 0.02) Then
            arr = New Double() {0, 0.005, 0.01, 0.015, 0.02}
            Return arr
        End If
        If (x <= 0.03) Then
            arr = New Double() {0, 0.01, 0.02, 0.03}
            Return arr
        End If
        If (x <= 0.04) Then
            arr = New Double() {0, 0.01, 0.02, 0.03, 0.04}
            Return arr
        End If
        If (x <= 0.05) Then
            arr = New Double() {0, 0.01, 0.02, 0.03, 0.04, 0.05}
            Return arr
        End If
        If (x <= 0.06) Then
            arr = New Double() {0, 0.02, 0.04, 0.06}
            Return arr
        End If
        If (x <= 0.07) Then
            arr = New Double() {0, 0.02, 0.04, 0.06, 0.07}
            Return arr
        End If
        If (x <= 0.08) Then
            arr = New Double() {0, 0.02, 0.04, 0.06, 0.08}
            Return arr
        End If
        If (x <= 0.09) Then
            arr = New Double() {0, 0.025, 0.05, 0.075, 0.09}
            Return arr
        End If
        If (x <= 0.1) Then
            arr = New Double() {0, 0.025, 0.05, 0.075, 0.1}
            Return arr
        End If
        If (x <= 0.15) Then
            arr = New Double() {0, 0.05, 0.1, 0.15}
            Return arr
        End If
        If (x <= 0.2) Then
            arr = New Double() {0, 0.05, 0.1, 0.15, 0.2}
            Return arr
        End If
        If (x <= 0.25) Then
            arr = New Double() {0, 0.05, 0.1, 0.15, 0.2, 0.25}
            Return arr
        End If
        If (x <= 0.3) Then
            arr = New Double() {0, 0.1, 0.2, 0.3}
            Return arr
        End If
        If (x <= 0.35) Then
            arr = New Double() {0, 0.1, 0.2, 0.3, 0.35}
            Return arr
        End If
        If (x <= 0.4) Then
            arr = New Double() {0, 0.1, 0.2, 0.3, 0.4}
            Return arr
        End If
        If (x <= 0.5) Then
            arr = New Double() {0, 0.1, 0.2, 0.3, 0.4, 0.5}
            Return arr
        End If
        If (x <= 0.6) Then
            arr = New Double() {0, 0.2, 0.4, 0.6}
            Return arr
        End If
        If (x <= 0.7) Then
            arr = New Double() {0, 0.2, 0.4, 0.6, 0.7}
            Return arr
        End If
        If (x <= 0.8) Then
            arr = New Double() {0, 0.2, 0.4, 0.6, 0.8}
            Return arr
        End If
        If (x <= 0.9) Then
            arr = New Double() {0, 0.2, 0.4, 0.6, 0.8, 0.9}
            Return arr
        End If

        arr = New Double() {0, 0.25, 0.5, 0.75, 1.0}
        Return arr

    End Function

    Protected Sub RenderAreaFill(ByVal iCanvas As GH_Canvas, ByVal rec As Rectangle)
        Dim brush As New SolidBrush(Color.FromArgb(100, Color.White))
        iCanvas.Graphics.FillRectangle(brush, rec)
        brush.Dispose()
    End Sub
    Protected Sub RenderAreaOutline(ByVal iCanvas As GH_Canvas, ByVal rec As Rectangle)
        GH_GraphicsUtil.RectangleShadow(iCanvas.Graphics, rec, 10, 50)
        iCanvas.Graphics.DrawRectangle(Pens.Black, rec)
    End Sub

    ''' <summary>
    ''' Traces one closed outline along the bar tops, starting at the bottom-left corner. Each bar
    ''' adds a vertical step when its height changes and a horizontal run to its right edge. Count
    ''' labels and tick marks are collected along the way and drawn after the filled path.
    ''' </summary>
    Protected Sub RenderGraphBars(ByVal iCanvas As GH_Canvas, ByVal rec As Rectangle, ByVal factor As Double)

        Dim path As New GraphicsPath()
        Dim y0 As Integer = rec.Bottom
        Dim x0 As Integer = rec.Left
        Dim thres As Single = 0.5F * (CSng(rec.Top) + CSng(rec.Bottom))

        Dim tickPoints As New List(Of Integer)(100)
        Dim tickLabels As New List(Of String)(100)
        Dim tickLayout As New List(Of RectangleF)(100)

        Dim i As Integer
        For i = 0 To m_owner.Bars.Count() - 1
            ' x1 is the right edge of bar i; a plot 100 wide with 4 bars gives edges at left plus
            ' 25, 50, 75 and 100.
            Dim x1 As Integer = rec.Left + Convert.ToInt32((CDbl(i + 1)) * (CDbl(rec.Width) / CDbl(m_owner.Bars.Count)))
            ' Height is m_percent times the plot height times factor; 0.5 with height 100 and
            ' factor 1.6 puts the top 80 pixels above the bottom.
            Dim y1 As Integer = rec.Bottom - Convert.ToInt32(m_owner.Bars(i).m_percent * CDbl(rec.Height) * factor)

            If (y1 <> y0) Then path.AddLine(x0, y0, x0, y1)
            ' A bar that rounds to zero width adds no run, tick or label, and x0 stays put so the
            ' next bar continues from the same edge.
            If (x1 <> x0) Then
                path.AddLine(x0, y1, x1, y1)

                tickPoints.Add(x1)
                Dim text As String = m_owner.Bars(i).m_count.ToString()
                Dim size As SizeF = iCanvas.Graphics.MeasureString(text, GH_FontServer.Small)

                ' A label is kept only if it fits within the bar's width. tickLabels and
                ' tickLayout grow together, so their indices stay paired.
                If (size.Width < x1 - x0) Then
                    tickLabels.Add(text)

                    ' Tops in the lower half of the plot get the label just above them; higher
                    ' tops get it just inside, below the top.
                    If (CSng(y1) > thres) Then
                        tickLayout.Add(New RectangleF(CSng(x0), CSng(y1) - size.Height, CSng(x1 - x0), size.Height))
                    Else
                        tickLayout.Add(New RectangleF(CSng(x0), CSng(y1), CSng(x1 - x0), size.Height))
                    End If

                End If

                x0 = x1
            End If
            y0 = y1
        Next i
        ' Drops back to the bottom at the right edge; CloseFigure then returns along the bottom to
        ' the start.
        If (y0 <> rec.Bottom) Then path.AddLine(rec.Right, y0, rec.Right, rec.Bottom)
        path.CloseFigure()

        Dim brush0 As New SolidBrush(m_owner.GraphColour)
        iCanvas.Graphics.FillPath(brush0, path)
        iCanvas.Graphics.DrawPath(Pens.Black, path)
        brush0.Dispose()
        path.Dispose()

        Dim format As New StringFormat()
        format.Alignment = StringAlignment.Center
        format.LineAlignment = StringAlignment.Center

        For i = 0 To tickLabels.Count - 1
            iCanvas.Graphics.DrawString(tickLabels(i), GH_FontServer.Small, Brushes.Black, tickLayout(i), format)
        Next i
        For Each x1 As Integer In tickPoints
            iCanvas.Graphics.DrawLine(Pens.Black, x1, rec.Bottom - 3, x1, rec.Bottom)
        Next

    End Sub
    ''' <summary>
    ''' Draws a dashed line for each series value, placed at its share of the top value. Percent
    ''' labels go left of the plot and the domain of the first and last bars goes beneath it. Text
    ''' is skipped in simple mode or below 50% zoom.
    ''' </summary>
    Protected Sub RenderPercentLines(ByVal iCanvas As GH_Canvas, ByVal rec As Rectangle, ByVal series As Double())

        Dim segmentPen As New Pen(Color.FromArgb(100, Color.Black))
        With segmentPen
            .DashPattern = New Single() {2, 2}
        End With

        Dim renderText As Boolean = Not (DrawSimpleGraph)
        If (iCanvas.Viewport.Zoom < 0.5F) Then renderText = False

        Dim L As Integer
        For L = 0 To series.GetUpperBound(0)

            ' Dividing by the last value makes the top gridline meet the plot top, matching how
            ' factor scales the bars.
            Dim p As Double = series(L) / series(series.Length - 1)
            Dim y As Integer = Convert.ToInt32(rec.Bottom - p * CDbl(rec.Height))

            iCanvas.Graphics.DrawLine(segmentPen, rec.Left, y, rec.Right, y)
            If (renderText = True) Then
                Dim txt As String = String.Format("{0}%", Math.Round(series(L) * 100.0, 1))
                Dim txtsize As Size = GH_FontServer.MeasureString(txt, GH_FontServer.Small)
                ' Labels are right-aligned against the plot's left edge, and their top is kept no
                ' higher than the content box.
                iCanvas.Graphics.DrawString(txt, GH_FontServer.Small, Brushes.Black, CSng(rec.Left - txtsize.Width), Math.Max(CSng(y) - 0.5F * CSng(txtsize.Height), m_contentbox.Top))
            End If

        Next L

        'Render axis domain.
        If (renderText = True) Then
            ' Values are rounded to 4 decimals with at least one shown; strings over 10 characters
            ' fall back to the default ToString form.
            Dim txt1 As String = String.Format("{0:0.0####}", Math.Round(m_owner.Bars(0).m_min, 4))
            If (txt1.Length > 10) Then txt1 = Math.Round(m_owner.Bars(0).m_min, 4).ToString()
            Dim txt1size As Size = GH_FontServer.MeasureString(txt1, GH_FontServer.Small)
            iCanvas.Graphics.DrawString(txt1, GH_FontServer.Small, Brushes.Black, CSng(rec.Left), CSng(rec.Bottom + 2))

            txt1 = String.Format("{0:0.0####}", Math.Round(m_owner.Bars(m_owner.Bars.Count - 1).m_max, 4))
            If (txt1.Length > 10) Then txt1 = Math.Round(m_owner.Bars(m_owner.Bars.Count - 1).m_max, 4).ToString()
            txt1size = GH_FontServer.MeasureString(txt1, GH_FontServer.Small)
            iCanvas.Graphics.DrawString(txt1, GH_FontServer.Small, Brushes.Black, CSng(rec.Right - txt1size.Width), CSng(rec.Bottom + 2))
        End If

        segmentPen.Dispose()
    End Sub

#End Region

End Class

End Namespace
