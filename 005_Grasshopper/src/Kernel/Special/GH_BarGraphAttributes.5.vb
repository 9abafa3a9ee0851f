' Canvas attributes for a resizable bar graph object. They lay out a box at the pivot, clamp it to
' 50x50, and inset the content area by 6 px. Render_CreateUIObjects lazily builds a capsule from
' the layout, and ExpireLayout_Internal disposes it so it is rebuilt. Render_Internal draws wires
' on the wire channel. On the object channel it draws the capsule, a translucent fill, the bars
' scaled by SolveScaleSeries and ScaleSeries, dashed percentage grid lines, and finally the
' outline. The capsule must exist before the object channel renders, or only an assertion is
' raised and nothing is drawn.
Imports System

Imports System.Collections.Generic
Imports System.Linq
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Parameters

Imports Rhino.Geometry
Imports Rhino
Imports Rhino.Collections
Imports Rhino.DocObjects

Namespace Grasshopper.Kernel.Special
  Public Class GH_BarGraphAttributes
    Inherits GH_ResizableAttributes(Of GH_BarGraph)

    ''' <summary>
    ''' The initial 150x150 box is only a starting size; Layout_Internal moves it to the pivot and
    ''' enforces the minimum.
    ''' </summary>
    Public Sub New(ByVal nOwner As GH_BarGraph)
      MyBase.new(nOwner)
      m_boundingbox = New Rectangle(0, 0, 150, 150)
      m_contentbox = m_boundingbox
    End Sub
    Public Overrides ReadOnly Property [PathName]() As String
      Get
        Return "BarGraph"
      End Get
    End Property

#Region " Layout "
    Protected Overrides Sub Layout_Internal()
      ' Make sure all boxes are precisely aligned.
      m_boundingbox = GH_Convert.ToRectangle(m_boundingbox)
      m_boundingbox.Location = [Pivot]
      If m_boundingbox.Width < [MinimumSize].Width Then
        m_boundingbox.Width = [MinimumSize].Width
      End If
      If m_boundingbox.Height < [MinimumSize].Height Then
        m_boundingbox.Height = [MinimumSize].Height
      End If
      m_contentbox = m_boundingbox
      m_contentbox.Inflate(-6, -6)
    End Sub
#End Region

#Region " Input and Layout Management "
    ''' <summary>
    ''' Dropping the cached capsule makes the next Render_CreateUIObjects rebuild it with the
    ''' current bounds and message level.
    ''' </summary>
    Protected Overrides Sub ExpireLayout_Internal()
      If (r_graphbox IsNot Nothing) Then
        r_graphbox.Dispose()
        r_graphbox = Nothing
      End If
    End Sub
#End Region

#Region " Custom UI "
    Protected Overloads Overrides ReadOnly Property [MinimumSize]() As Size
      Get
        Return New Size(50, 50)
      End Get
    End Property
    Protected Overloads Overrides ReadOnly Property [SizingBorders]() As Padding
      Get
        Return New Padding(6)
      End Get
    End Property
#End Region

#Region " Event Responders "
    ''' <summary>
    ''' Every double click is returned as Ignore, so this object takes no action on it.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(sender As Canvas.GH_Canvas, e As GH_CanvasMouseEvent) As Canvas.GH_ObjectResponse
      Return GH_ObjectResponse.Ignore
    End Function
#End Region

#Region " Render "
    Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As GH_Canvas)
      ' Create capsule.
      If (r_graphbox Is Nothing) Then
        ' The palette is chosen only when the capsule is built. A change in the owner's message
        ' level therefore appears only after the layout expires and the capsule is recreated.
        If m_owner.RuntimeMessageLevel = GH_RuntimeMessageLevel.Error Then
          r_graphbox = GH_Capsule.CreateCapsule(m_boundingbox, GH_Palette.Error, 5, 30)
        Else
          r_graphbox = GH_Capsule.CreateCapsule(m_boundingbox, GH_Palette.Hidden, 5, 30)
        End If
        r_graphbox.AddInputGrip(InputGrip.Y)
        r_graphbox.AddOutputGrip(OutputGrip.Y)
      End If
    End Sub
    Protected Overrides Sub Render_Internal(ByVal iCanvas As GH_Canvas, ByVal iChannel As GH_CanvasChannel)
      ' Draw Wires
      If (iChannel = GH_CanvasChannel.Wires) Then
        If m_owner.SourceCount > 0 Then
          RenderConnections(iCanvas.Painter, m_owner.Sources, m_owner.WireDisplay)
        End If
        ' Draw Path Variables
      ElseIf iChannel = GH_CanvasChannel.Objects Then
        ' Nothing on the object channel is drawn when the bounding box, grown by 10 px, is outside
        ' the viewport.
        If Not iCanvas.Viewport.IsVisible(BoundingBox, 10) Then Return
        If r_graphbox Is Nothing Then
          ASSERT(New Guid("{2C446817-7D7F-48c6-A99C-741CEC3596D5}"), "Graphbox is null")
          Return
        End If
        ' Render type contentbox.
        r_graphbox.Render(iCanvas.Graphics, Selected, m_owner.Locked, True)

        ' Render additional details.
        If iCanvas.Viewport.Zoom = 1.0! Then
          ' ClearType text is used only at exactly 100% zoom; every other zoom level uses
          ' anti-aliased text.
          iCanvas.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_ClearType
        Else
          iCanvas.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_AntiAlias
        End If

        ' Recalculate scale factors.
        Dim contentrectangle As Rectangle = GH_Convert.ToRectangle(m_contentbox)
        ' innerRectangle holds the bars. It is smaller than the content box when label margins are
        ' needed (see GraphRectangle).
        Dim innerRectangle As Rectangle = GraphRectangle(contentrectangle)
        RenderAreaFill(iCanvas, contentrectangle)

        ' With bars present, a null series means there is no tallest bar or no data items. In that
        ' case only the fill and outline appear. Without bars, a placeholder message is drawn when
        ' zoom exceeds 0.4.
        If (m_owner.Bars IsNot Nothing AndAlso m_owner.Bars.Count > 0) Then
          Dim factor As Double = 1.0
          Dim series() As Double = SolveScaleSeries(innerRectangle, factor)
          If (series IsNot Nothing) Then
            RenderGraphBars(iCanvas, innerRectangle, factor)
            RenderPercentLines(iCanvas, innerRectangle, series)
          End If
        Else
          If (iCanvas.Viewport.Zoom > 0.4!) Then
            Dim format As New StringFormat()
            format.LineAlignment = StringAlignment.Center
            format.Alignment = StringAlignment.Center
            format.Trimming = StringTrimming.EllipsisCharacter
            Dim brush As New SolidBrush(Color.FromArgb(100, Color.Black))
            iCanvas.Graphics.DrawString("Bar graph contains no data…", GH_FontServer.Script, brush, contentrectangle, format)
            brush.Dispose()
            format.Dispose()
          End If
        End If

        ' The outline and its shadow are drawn after the bars so they sit on top of the bar edges.
        RenderAreaOutline(iCanvas, contentrectangle)
      End If
    End Sub
#End Region

#Region " Internals "
    ''' <summary>
    ''' The graph counts as simple when the content box is under 100 px in either direction. Simple
    ''' graphs get no label margins, and RenderPercentLines draws no text for them.
    ''' </summary>
    Public Function DrawSimpleGraph() As Boolean
      If (m_contentbox.Width < 100) Then Return True
      If (m_contentbox.Height < 100) Then Return True
      Return False
    End Function
    ''' <summary>
    ''' In full mode the rectangle keeps 24 px on the left for percentage labels, 5 px at the top
    ''' and 20 px at the bottom for the range labels. For a 138x138 content box at (6,6), the result
    ''' is a 114x113 rectangle at (30,11), with its bottom at 124 instead of 144.
    ''' </summary>
    Protected Function GraphRectangle(ByVal base As Rectangle) As Rectangle
      If (DrawSimpleGraph) Then Return base

      base.Width -= 24
      base.X += 24
      base.Height -= 25
      base.Y += 5

      Return base
    End Function
    ''' <summary>
    ''' maxcount is the share of all data items held by the tallest bar. ScaleSeries picks grid
    ''' values whose last entry is the top gridline, and factor = maxcount / last value rescales the
    ''' bars to that gridline. For example, 33 of 120 items gives 0.275, which selects the series 0,
    ''' 0.1, 0.2, 0.3 and a factor of 0.275/0.3 ≈ 0.917. Both early exits set factor to 1 and return
    ''' Nothing.
    ''' </summary>
    Protected Function SolveScaleSeries(ByVal rec As Rectangle, ByRef factor As Double) As Double()
      Dim index As Integer = m_owner.MaxBarIndex
      If (index < 0) Then
        factor = 1
        Return Nothing
      End If
      Dim countall As Integer = m_owner.VolatileDataCount
      If (countall <= 0) Then
        factor = 1
        Return Nothing
      End If

      Dim maxcount As Double = CDbl(m_owner.Bars(index).m_count) / CDbl(countall)
      Dim series() As Double = ScaleSeries(maxcount)
      factor = maxcount / series(series.Length - 1)
      Return series
    End Function
    ''' <summary>
    ''' Returns the first table, in ascending thresholds, whose last value equals the branch
    ''' threshold. The top gridline is therefore at least x whenever x ≤ 1. Any x at or below 0.01,
    ''' including zero or negatives, gets the finest table. Anything above 0.9 gets quarter steps up
    ''' to 1.0. Some tables end with a shorter final step, such as 0.06 then 0.07.
    ''' </summary>
    Protected Function ScaleSeries(ByVal x As Double) As Double()
      Dim s() As Double

      If (x <= 0.01) Then
        ReDim s(5)
        s(0) = 0.0
        s(1) = 0.002
        s(2) = 0.004
        s(3) = 0.006
        s(4) = 0.008
        s(5) = 0.01
      ElseIf (x <= 0.02) Then
        ReDim s(4)
        s(0) = 0.0
        s(1) = 0.005
        s(2) = 0.01
        s(3) = 0.015
        s(4) = 0.02
      ElseIf (x <= 0.03) Then
        ReDim s(3)
        s(0) = 0.0
        s(1) = 0.01
        s(2) = 0.02
        s(3) = 0.03
      ElseIf (x <= 0.04) Then
        ReDim s(4)
        s(0) = 0.0
        s(1) = 0.01
        s(2) = 0.02
        s(3) = 0.03
        s(4) = 0.04
      ElseIf (x <= 0.05) Then
        ReDim s(5)
        s(0) = 0.0
        s(1) = 0.01
        s(2) = 0.02
        s(3) = 0.03
        s(4) = 0.04
        s(5) = 0.05
      ElseIf (x <= 0.06) Then
        ReDim s(3)
        s(0) = 0.0
        s(1) = 0.02
        s(2) = 0.04
        s(3) = 0.06
      ElseIf (x <= 0.07) Then
        ReDim s(4)
        s(0) = 0.0
        s(1) = 0.02
        s(2) = 0.04
        s(3) = 0.06
        s(4) = 0.07
      ElseIf (x <= 0.08) Then
        ReDim s(4)
        s(0) = 0.0
        s(1) = 0.02
        s(2) = 0.04
        s(3) = 0.06
        s(4) = 0.08
      ElseIf (x <= 0.09) Then
        ReDim s(4)
        s(0) = 0.0
        s(1) = 0.025
        s(2) = 0.05
        s(3) = 0.075
        s(4) = 0.09
      ElseIf (x <= 0.1) Then
        ReDim s(4)
        s(0) = 0.0
        s(1) = 0.025
        s(2) = 0.05
        s(3) = 0.075
        s(4) = 0.1
      ElseIf (x <= 0.15) Then
        ReDim s(3)
        s(0) = 0.0
        s(1) = 0.05
        s(2) = 0.1
        s(3) = 0.15
      ElseIf (x <= 0.2) Then
        ReDim s(4)
        s(0) = 0.0
        s(1) = 0.05
        s(2) = 0.1
        s(3) = 0.15
        s(4) = 0.2
      ElseIf (x <= 0.25) Then
        ReDim s(5)
        s(0) = 0.0
        s(1) = 0.05
        s(2) = 0.1
        s(3) = 0.15
        s(4) = 0.2
        s(5) = 0.25
      ElseIf (x <= 0.3) Then
        ReDim s(3)
        s(0) = 0.0
        s(1) = 0.1
        s(2) = 0.2
        s(3) = 0.3
      ElseIf (x <= 0.35) Then
        ReDim s(4)
        s(0) = 0.0
        s(1) = 0.1
        s(2) = 0.2
        s(3) = 0.3
        s(4) = 0.35
      ElseIf (x <= 0.4) Then
        ReDim s(4)
        s(0) = 0.0
        s(1) = 0.1
        s(2) = 0.2
        s(3) = 0.3
        s(4) = 0.4
      ElseIf (x <= 0.5) Then
        ReDim s(5)
        s(0) = 0.0
        s(1) = 0.1
        s(2) = 0.2
        s(3) = 0.3
        s(4) = 0.4
        s(5) = 0.5
      ElseIf (x <= 0.6) Then
        ReDim s(3)
        s(0) = 0.0
        s(1) = 0.2
        s(2) = 0.4
        s(3) = 0.6
      ElseIf (x <= 0.7) Then
        ReDim s(4)
        s(0) = 0.0
        s(1) = 0.2
        s(2) = 0.4
        s(3) = 0.6
        s(4) = 0.7
      ElseIf (x <= 0.8) Then
        ReDim s(4)
        s(0) = 0.0
        s(1) = 0.2
        s(2) = 0.4
        s(3) = 0.6
        s(4) = 0.8
      ElseIf (x <= 0.9) Then
        ReDim s(5)
        s(0) = 0.0
        s(1) = 0.2
        s(2) = 0.4
        s(3) = 0.6
        s(4) = 0.8
        s(5) = 0.9
      Else
        ReDim s(4)
        s(0) = 0.0
        s(1) = 0.25
        s(2) = 0.5
        s(3) = 0.75
        s(4) = 1.0
      End If

      Return s
    End Function
#End Region

#Region " Render Methods "
    Protected Sub RenderAreaFill(ByVal iCanvas As GH_Canvas, ByVal rec As Rectangle)
      Dim brAreaFill As New SolidBrush(Color.FromArgb(100, Color.White))
      iCanvas.Graphics.FillRectangle(brAreaFill, rec)
      brAreaFill.Dispose()
    End Sub
    Protected Sub RenderAreaOutline(ByVal iCanvas As GH_Canvas, ByVal rec As Rectangle)
      GH_GraphicsUtil.ShadowRectangle(iCanvas.Graphics, rec, 10, 50)
      iCanvas.Graphics.DrawRectangle(Pens.Black, rec)
    End Sub
    ''' <summary>
    ''' Builds one closed step outline for all bars instead of separate rectangles. Bar i spans from
    ''' the previous boundary to Left + (i+1)·Width/Count, rounded. In a 100 px wide rectangle with
    ''' 3 bars, the boundaries fall at 33, 67 and 100. Bar tops are Bottom −
    ''' m_percent·Height·factor.
    ''' </summary>
    Protected Sub RenderGraphBars(ByVal iCanvas As GH_Canvas, ByVal rec As Rectangle, ByVal factor As Double)
      Dim gpBars As New GraphicsPath()
      Dim boxes As New List(Of RectangleF)(100)
      Dim lbls As New List(Of String)(100)
      Dim lins As New List(Of Integer)(100)

      Dim hh1 As Integer = rec.Bottom
      Dim xx1 As Integer = rec.Left

      Dim y0 As Single = 0.5! * (rec.Top + rec.Bottom)
      For i As Integer = 0 To m_owner.Bars.Count - 1
        Dim xx2 As Integer = rec.Left + System.Convert.ToInt32((i + 1) * (CDbl(rec.Width) / CDbl(m_owner.Bars.Count)))
        Dim hh2 As Integer = rec.Bottom - System.Convert.ToInt32(m_owner.Bars(i).m_percent * rec.Height * factor)
        ' A vertical segment is added only when the height changes, so equal neighbouring bars
        ' share one flat top.
        If hh2 <> hh1 Then gpBars.AddLine(xx1, hh1, xx1, hh2)
        ' A slot that rounds to zero width adds no top segment, label or tick. This happens when
        ' there are more bars than pixels.
        If xx2 <> xx1 Then
          gpBars.AddLine(xx1, hh2, xx2, hh2)
          lins.Add(xx2)
          Dim lbl As String = m_owner.Bars(i).m_count.ToString
          Dim sz As SizeF = iCanvas.Graphics.MeasureString(lbl, GH_FontServer.Small)
          ' A count label is kept only if it fits inside its slot. Its box is added in the same
          ' step, so lbls and boxes stay index-aligned. For a bar whose top lies below the
          ' vertical middle, the label sits just above the top. For a taller bar, it sits just
          ' inside below the top.
          If sz.Width < (xx2 - xx1) Then
            lbls.Add(lbl)
            If (hh2 > y0) Then
              boxes.Add(New RectangleF(xx1, hh2 - sz.Height, xx2 - xx1, sz.Height))
            Else
              boxes.Add(New RectangleF(xx1, hh2, xx2 - xx1, sz.Height))
            End If
          End If
          xx1 = xx2
        End If
        hh1 = hh2
      Next
      ' The path returns down the right edge to the baseline, and CloseFigure runs along the
      ' bottom back to the start point.
      If hh1 <> rec.Bottom Then gpBars.AddLine(rec.Right, hh1, rec.Right, rec.Bottom)
      gpBars.CloseFigure()

      Dim brBars As New SolidBrush(m_owner.GraphColour)
      iCanvas.Graphics.FillPath(brBars, gpBars)
      iCanvas.Graphics.DrawPath(Pens.Black, gpBars)
      gpBars.Dispose()
      brBars.Dispose()

      Dim sf As New StringFormat
      sf.Alignment = StringAlignment.Center
      sf.LineAlignment = StringAlignment.Center
      For i As Integer = 0 To lbls.Count - 1
        iCanvas.Graphics.DrawString(lbls(i), GH_FontServer.Small, Brushes.Black, boxes(i), sf)
      Next
      sf.Dispose()

      For Each lin As Integer In lins
        ' Each drawn bar gets a 3 px tick at its right boundary, rising from the baseline.
        iCanvas.Graphics.DrawLine(Pens.Black, lin, rec.Bottom - 3, lin, rec.Bottom)
      Next
    End Sub
    ''' <summary>
    ''' Each grid line sits at series(i)/last of the rectangle's height. For the series 0, 0.1, 0.2,
    ''' 0.3, lines fall at 0, 1/3, 2/3 and the full height. Labels appear only for full graphs at
    ''' zoom 0.5 or more.
    ''' </summary>
    Protected Sub RenderPercentLines(ByVal iCanvas As GH_Canvas, ByVal rec As Rectangle, ByVal series As Double())
      Dim lbl As String
      Dim sze As Size
      Dim drawFullGraph As Boolean

      Dim gridPen As New Pen(Color.FromArgb(100, Color.Black))
      gridPen.DashPattern = New Single() {2.0!, 2.0!}
      drawFullGraph = Not (DrawSimpleGraph())

      If (iCanvas.Viewport.Zoom < 0.5) Then
        drawFullGraph = False
      End If

      For i As Integer = 0 To series.GetUpperBound(0)
        Dim pct As Double = series(i) / series(series.Length - 1)
        Dim yy As Integer = Convert.ToInt32(rec.Bottom - pct * rec.Height)
        iCanvas.Graphics.DrawLine(gridPen, rec.Left, yy, rec.Right, yy)
        If (drawFullGraph) Then
          ' Values are shown as percentages with one decimal, so 0.002 becomes "0.2%". Each label
          ' is right-aligned against the graph's left edge and kept from rising above the content
          ' box.
          lbl = String.Format("{0}%", Math.Round(series(i) * 100.0, 1))
          sze = GH_FontServer.MeasureString(lbl, GH_FontServer.Small)
          iCanvas.Graphics.DrawString(lbl, GH_FontServer.Small, Brushes.Black, rec.Left - sze.Width, Math.Max(yy - 0.5! * sze.Height, Me.m_contentbox.Top))
        End If
      Next

      If (drawFullGraph) Then
        ' The first bar's minimum and the last bar's maximum are printed under the left and right
        ' ends. They are rounded to 4 decimals, and the plain ToString form is used when the
        ' formatted text exceeds 10 characters. Bars(0) is only reached when the caller has found
        ' at least one bar.
        lbl = String.Format("{0:0.0####}", Math.Round(m_owner.Bars(0).m_min, 4))
        If (lbl.Length > 10) Then lbl = Math.Round(m_owner.Bars(0).m_min, 4).ToString
        sze = GH_FontServer.MeasureString(lbl, GH_FontServer.Small)
        iCanvas.Graphics.DrawString(lbl, GH_FontServer.Small, Brushes.Black, rec.Left, rec.Bottom + 2)

        lbl = String.Format("{0:0.0####}", Math.Round(m_owner.Bars(m_owner.Bars.Count - 1).m_max, 4))
        If (lbl.Length > 10) Then lbl = Math.Round(m_owner.Bars(m_owner.Bars.Count - 1).m_max, 4).ToString
        sze = GH_FontServer.MeasureString(lbl, GH_FontServer.Small)
        iCanvas.Graphics.DrawString(lbl, GH_FontServer.Small, Brushes.Black, rec.Right - sze.Width, rec.Bottom + 2)
      End If

      gridPen.Dispose()
    End Sub
#End Region

  End Class
End Namespace
