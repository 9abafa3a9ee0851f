' Lays out and paints a bar graph component on the canvas. Layout_Internal fixes the box at the
' pivot with a 50-pixel minimum size. Render_CreateUIObjects builds and caches the framed box
' until ExpireLayout_Internal drops it. Render_Internal draws wires on the first channel and the
' graph on the objects channel. On the graph path, SolveScaleSeries picks tick values from
' ScaleSeries along with a height factor. RenderGraphBars then draws the stepped bar outline, and
' RenderPercentLines draws the dashed tick lines and labels, both inside the rectangle that
' GraphRectangle carves from the content box.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Namespace Grasshopper.Kernel.Special

  Public Class EH_BarGraphAttributes
    Inherits EH_Attributes

#Region " Instance Fields / Properties "
    Protected r_graphbox As EH_UI_Box
#End Region

#Region "constructors"
    ''' <summary>
    ''' Starts with a 150 by 150 box at the origin, which Layout_Internal later moves to the pivot.
    ''' A null owner is reported through the assertion, but construction continues.
    ''' </summary>
    Public Sub New(ByVal nOwner As EH_BarGraph)
      MyBase.New()
      If nOwner Is Nothing Then
        ASSERT_Util.ASSERT(New Guid("{6ED7087E-33F4-4d3f-B532-815788D69EC6}"), "Attributes cannot be constructed with a null-reference")
      End If
      Me.m_Owner = nOwner
      Me.m_boundingbox = New Drawing.Rectangle(0, 0, 150, 150)
      Me.m_contentbox = Me.m_boundingbox
    End Sub
#End Region

#Region "casting methods"
#End Region

#Region "Duplicate methods"
    Public Overrides Function Duplicate() As IEH_Attributes
      ' The copy shares the same owner object and takes the base class's default data from this
      ' instance.
      Dim obj As New EH_BarGraphAttributes(Me.m_Owner)
      obj.CopyDefaultData(Me)
      Return obj
    End Function


#End Region

#Region "IEH_DefinitionObject Methods"
    Public Overrides Property Owner() As IEH_DefinitionObject
      Get
        Return Me.m_Owner
      End Get
      Set(ByVal value As IEH_DefinitionObject)
        If value Is Nothing OrElse Not TypeOf (value) Is EH_BarGraph Then
          ASSERT_Util.ASSERT(New Guid("{CE11EFD4-09C1-459f-8CE3-D67FE69CFBA4}"), "Owner property of EH_BarGraphAttributes cannot be a non-EH_BarGraph object")
        End If
        Me.m_Owner = value
      End Set
    End Property
    Public Overrides ReadOnly Property PathName() As String
      Get
        Return "BarGraph"
      End Get
    End Property
#End Region

#Region "Layout methods"

    Protected Overrides Sub Layout_Internal()
      Me.m_boundingbox = EH_Convert.ToRectangle(Me.m_boundingbox)
      Me.m_boundingbox.Location = Pivot

      ' Each side is clamped to at least 50 pixels, so the content box, 5 pixels in on every side,
      ' is never smaller than 40 by 40.
      If Me.m_boundingbox.Width < 50 Then Me.m_boundingbox.Width = 50
      If Me.m_boundingbox.Height < 50 Then Me.m_boundingbox.Height = 50
      Me.m_contentbox = Me.m_boundingbox
      Me.m_contentbox.Inflate(-5, -5)
    End Sub
#End Region

#Region "Rendering methods"
    Protected Overrides Sub ExpireLayout_Internal()
      r_graphbox = Nothing
    End Sub
    ''' <summary>
    ''' The box is built once and reused across paints. Its palette reflects the owner's error state
    ''' only at creation, so a change of message level shows once the layout has been expired.
    ''' </summary>
    Protected Overrides Sub Render_CreateUIObjects(ByVal iCanvas As EH_Canvas)
      If r_graphbox Is Nothing Then
        If Me.m_Owner.RuntimeMessageLevel = EH_RuntimeMessageLevel.Error Then
          r_graphbox = New EH_UI_Box(Me.m_boundingbox, EH_Box_Palette.Error, 30, 5)
        Else
          r_graphbox = New EH_UI_Box(Me.m_boundingbox, EH_Box_Palette.White, 30, 5)
        End If
        r_graphbox.AddInputGrip(InputGrip.Y)
        r_graphbox.AddOutputGrip(Me.OutputGrip.Y)
      End If
    End Sub
    Protected Overrides Sub Render_Internal(ByVal iCanvas As EH_Canvas, ByVal iChannel As EH_CanvasChannel)
      ' Wires are painted on the first channel, beneath the objects drawn later.
      If iChannel = EH_CanvasChannel.First AndAlso m_Owner.SourceCount > 0 Then
        RenderConnections(iCanvas.Painter, Me.m_Owner.Sources)
      End If
      If iChannel = EH_CanvasChannel.Objects Then
        ' This relies on Render_CreateUIObjects having run for the current layout; otherwise the
        ' assertion fires and nothing else is drawn.
        If r_graphbox Is Nothing Then
          ASSERT_Util.ASSERT(New Guid("{2C446817-7D7F-48c6-A99C-741CEC3596D5}"), "Graphbox is null")
          Return
        End If
        r_graphbox.RenderToDevice(iCanvas.Graphics, Selected, False)
        Dim rc As Drawing.Rectangle = EH_Convert.ToRectangle(Me.m_contentbox)
        Dim rg As Drawing.Rectangle = Me.GraphRectangle(rc)
        RenderAreaFill(iCanvas, rc)   'Background
        ' With bars, the scale and bars are drawn only when SolveScaleSeries returns a series.
        ' Without bars, a placeholder message appears unless the zoom is 0.4 or lower.
        If (Not Me.m_Owner.Bars Is Nothing) AndAlso (Me.m_Owner.Bars.Count > 0) Then
          Dim factor As Double = 1
          Dim scale As Double() = Me.SolveScaleSeries(rg, factor)
          If Not scale Is Nothing Then
            Me.RenderGraphBars(iCanvas, rg, factor)
            Me.RenderPercentLines(iCanvas, rg, scale)
          End If
        ElseIf iCanvas.Viewport.Zoom > 0.4F Then
          Dim sf As New Drawing.StringFormat
          sf.LineAlignment = Drawing.StringAlignment.Center
          sf.Alignment = Drawing.StringAlignment.Center
          sf.Trimming = Drawing.StringTrimming.EllipsisCharacter
          Dim textbrush As Drawing.Brush = New Drawing.SolidBrush(Drawing.Color.FromArgb(100, Drawing.Color.Black))
          Dim originalrenderer As Drawing.Text.TextRenderingHint = iCanvas.Graphics.TextRenderingHint
          ' ClearType is used only at exactly 100% zoom and anti-aliasing everywhere else; the
          ' canvas's original hint is restored afterwards.
          If iCanvas.Viewport.Zoom = 1 Then
            iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
          Else
            iCanvas.Graphics.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
          End If
          iCanvas.Graphics.DrawString("Bar graph contains no data…", EH_FontServer.Script, textbrush, rc, sf)
          textbrush.Dispose()
          iCanvas.Graphics.TextRenderingHint = originalrenderer
        End If
        ' Drawn last so the black frame sits over the fill and the bars.
        Me.RenderAreaOutline(iCanvas, rc)  'outline
      End If
    End Sub
#Region "rendering subsystem"
    ''' <summary>
    ''' Below 100 pixels in either direction, the graph omits its axis margins and number labels.
    ''' </summary>
    Public Function DrawSimpleGraph() As Boolean
      If Me.m_contentbox.Width < 100 Then Return True
      If Me.m_contentbox.Height < 100 Then Return True
      Return False
    End Function
    Protected Function GraphRectangle(ByVal base As Drawing.Rectangle) As Drawing.Rectangle
      If Me.DrawSimpleGraph() Then Return base
      ' Reserves 24 pixels on the left for percent labels, 5 at the top, and 20 at the bottom for
      ' the min and max values. For example, a content box at 0,0 of 140 by 140 gives 24,5 of 116
      ' by 115.
      base.Width -= 24
      base.X += 24
      base.Height -= 25
      base.Y += 5
      Return base
    End Function
    ''' <summary>
    ''' factor is the tallest bar's share of all data divided by the top tick. Example: 37 of 200
    ''' values gives 0.185, ScaleSeries returns 0 through 0.2 in steps of 0.05, and factor becomes
    ''' 0.925. With no tallest bar or no data, it returns Nothing and sets factor to 1.
    ''' </summary>
    Protected Function SolveScaleSeries(ByVal rec As Drawing.Rectangle, ByRef factor As Double) As Double()
      Dim max_index As Integer = Me.m_Owner.MaxBarIndex
      If max_index < 0 Then
        factor = 1
        Return Nothing
      End If
      Dim max_count As Integer = Me.m_Owner.VolatileDataCount
      If max_count <= 0 Then
        factor = 1
        Return Nothing
      End If
      Dim max_barfactor As Double = CType(Me.m_Owner.Bars(max_index).m_count, Double) / CType(max_count, Double)
      Dim scale As Double() = ScaleSeries(max_barfactor)
      factor = max_barfactor / scale(scale.Length - 1)
      Return scale
    End Function
    ''' <summary>
    ''' The first branch whose threshold is not below x wins, and each branch's last value equals
    ''' its threshold. So for x up to 1 the top tick is never below x and factor stays at most 1.
    ''' Every series starts at 0, and anything above 0.9 falls through to quarters up to 1.
    ''' </summary>
    Protected Function ScaleSeries(ByVal x As Double) As Double()
      If x <= 0.01 Then
        Dim rc(5) As Double
        rc(0) = 0 : rc(1) = 0.002
        rc(2) = 0.004 : rc(3) = 0.006
        rc(4) = 0.008 : rc(5) = 0.01
        Return rc
      End If
      If x <= 0.02 Then
        Dim rc(4) As Double
        rc(0) = 0 : rc(1) = 0.005
        rc(2) = 0.01 : rc(3) = 0.015
        rc(4) = 0.02
        Return rc
      End If
      If x <= 0.03 Then
        Dim rc(3) As Double
        rc(0) = 0 : rc(1) = 0.01
        rc(2) = 0.02 : rc(3) = 0.03
        Return rc
      End If
      If x <= 0.04 Then
        Dim rc(4) As Double
        rc(0) = 0 : rc(1) = 0.01
        rc(2) = 0.02 : rc(3) = 0.03
        rc(4) = 0.04
        Return rc
      End If
      If x <= 0.05 Then
        Dim rc(5) As Double
        rc(0) = 0 : rc(1) = 0.01
        rc(2) = 0.02 : rc(3) = 0.03
        rc(4) = 0.04 : rc(5) = 0.05
        Return rc
      End If

      If x <= 0.06 Then
        Dim rc(3) As Double
        rc(0) = 0 : rc(1) = 0.02
        rc(2) = 0.04 : rc(3) = 0.06
        Return rc
      End If
      If x <= 0.07 Then
        Dim rc(4) As Double
        rc(0) = 0 : rc(1) = 0.02
        rc(2) = 0.04 : rc(3) = 0.06
        rc(4) = 0.07
        Return rc
      End If
      If x <= 0.08 Then
        Dim rc(4) As Double
        rc(0) = 0 : rc(1) = 0.02
        rc(2) = 0.04 : rc(3) = 0.06
        rc(4) = 0.08
        Return rc
      End If
      If x <= 0.09 Then
        Dim rc(4) As Double
        rc(0) = 0 : rc(1) = 0.025
        rc(2) = 0.05 : rc(3) = 0.075
        rc(4) = 0.09
        Return rc
      End If
      If x <= 0.1 Then
        Dim rc(4) As Double
        rc(0) = 0 : rc(1) = 0.025
        rc(2) = 0.05 : rc(3) = 0.075
        rc(4) = 0.1
        Return rc
      End If

      If x <= 0.15 Then
        Dim rc(3) As Double
        rc(0) = 0 : rc(1) = 0.05
        rc(2) = 0.1 : rc(3) = 0.15
        Return rc
      End If
      If x <= 0.2 Then
        Dim rc(4) As Double
        rc(0) = 0 : rc(1) = 0.05
        rc(2) = 0.1 : rc(3) = 0.15
        rc(4) = 0.2
        Return rc
      End If
      If x <= 0.25 Then
        Dim rc(5) As Double
        rc(0) = 0 : rc(1) = 0.05
        rc(2) = 0.1 : rc(3) = 0.15
        rc(4) = 0.2 : rc(5) = 0.25
        Return rc
      End If
      If x <= 0.3 Then
        Dim rc(3) As Double
        rc(0) = 0 : rc(1) = 0.1
        rc(2) = 0.2 : rc(3) = 0.3
        Return rc
      End If
      If x <= 0.35 Then
        Dim rc(4) As Double
        rc(0) = 0 : rc(1) = 0.1
        rc(2) = 0.2 : rc(3) = 0.3
        rc(4) = 0.35
        Return rc
      End If
      If x <= 0.4 Then
        Dim rc(4) As Double
        rc(0) = 0 : rc(1) = 0.1
        rc(2) = 0.2 : rc(3) = 0.3
        rc(4) = 0.4
        Return rc
      End If
      If x <= 0.5 Then
        Dim rc(5) As Double
        rc(0) = 0 : rc(1) = 0.1
        rc(2) = 0.2 : rc(3) = 0.3
        rc(4) = 0.4 : rc(5) = 0.5
        Return rc
      End If

      If x <= 0.6 Then
        Dim rc(3) As Double
        rc(0) = 0 : rc(1) = 0.2
        rc(2) = 0.4 : rc(3) = 0.6
        Return rc
      End If
      If x <= 0.7 Then
        Dim rc(4) As Double
        rc(0) = 0 : rc(1) = 0.2
        rc(2) = 0.4 : rc(3) = 0.6
        rc(4) = 0.7
        Return rc
      End If
      If x <= 0.8 Then
        Dim rc(4) As Double
        rc(0) = 0 : rc(1) = 0.2
        rc(2) = 0.4 : rc(3) = 0.6
        rc(4) = 0.8
        Return rc
      End If
      If x <= 0.9 Then
        Dim rc(5) As Double
        rc(0) = 0 : rc(1) = 0.2
        rc(2) = 0.4 : rc(3) = 0.6
        rc(4) = 0.8 : rc(5) = 0.9
        Return rc
      End If

      Dim rc3(4) As Double
      rc3(0) = 0 : rc3(1) = 0.25
      rc3(2) = 0.5 : rc3(3) = 0.75
      rc3(4) = 1
      Return rc3
    End Function

    Protected Sub RenderAreaFill(ByVal iCanvas As EH_Canvas, ByVal rec As Drawing.Rectangle)
      Dim b As Drawing.Brush = New Drawing.SolidBrush(Drawing.Color.FromArgb(100, Drawing.Color.White))
      iCanvas.Graphics.FillRectangle(b, rec)
      b.Dispose()
    End Sub
    Protected Sub RenderAreaOutline(ByVal iCanvas As EH_Canvas, ByVal rec As Drawing.Rectangle)
      iCanvas.Graphics.DrawRectangle(Drawing.Pens.Black, rec)
    End Sub
    ''' <summary>
    ''' All bars form one closed stepped outline. Starting at the bottom-left, each bar adds a
    ''' vertical line to its height and a horizontal line across its width. The figure then drops to
    ''' the baseline at the right edge before closing.
    ''' </summary>
    Protected Sub RenderGraphBars(ByVal iCanvas As EH_Canvas, ByVal rec As Drawing.Rectangle, ByVal factor As Double)
      Dim path As New Drawing.Drawing2D.GraphicsPath
      Dim y_curr As Integer = rec.Bottom
      Dim x_curr As Integer = rec.Left
      Dim y_mid As Single = 0.5F * (CType(rec.Top, Single) + CType(rec.Bottom, Single))
      Dim textdex As New List(Of Integer)(100)
      Dim textvalues As New List(Of String)(100)
      Dim textrect As New List(Of Drawing.RectangleF)(100)
      For i As Integer = 0 To Me.m_Owner.Bars.Count - 1
        ' Right edges come from the cumulative share of the width, so rounding never builds up: 3
        ' bars across 100 pixels end at 33, 67 and 100.
        Dim x_next As Integer = rec.Left + CInt((i + 1) * (CType(rec.Width, Double) / CType(Me.m_Owner.Bars.Count, Double)))
        ' Screen y grows downward, so a taller bar gets a smaller y; factor scales heights against
        ' the top tick of the scale.
        Dim y_next As Integer = rec.Bottom - CInt(Me.m_Owner.Bars(i).m_percent * rec.Height * factor)
        If y_next <> y_curr Then path.AddLine(x_curr, y_curr, x_curr, y_next)
        ' A bar narrower than a pixel adds no horizontal segment, tick mark or label, but its
        ' height still becomes the start of the next step.
        If x_next <> x_curr Then
          path.AddLine(x_curr, y_next, x_next, y_next)
          textdex.Add(x_next)
          Dim s As String = Me.m_Owner.Bars(i).m_count.ToString
          Dim textsize As Drawing.SizeF = iCanvas.Graphics.MeasureString(s, EH_FontServer.Small)
          ' The count label is kept only when it fits inside the bar's width.
          If textsize.Width < CType(x_next, Single) - CType(x_curr, Single) Then
            textvalues.Add(s)
            ' Bars whose top lies in the lower half get their label just above the top; taller
            ' bars get it just below, inside the fill.
            If y_next > y_mid Then
              textrect.Add(New Drawing.RectangleF(x_curr, y_next - textsize.Height, x_next - x_curr, textsize.Height))
            Else
              textrect.Add(New Drawing.RectangleF(x_curr, y_next, x_next - x_curr, textsize.Height))
            End If

          End If
          x_curr = x_next
        End If
        y_curr = y_next
      Next
      If y_curr <> rec.Bottom Then
        path.AddLine(rec.Right, y_curr, rec.Right, rec.Bottom)
      End If
      path.CloseFigure()
      Dim brush As Drawing.Brush = New Drawing.SolidBrush(Me.m_Owner.GraphColour)
      iCanvas.Graphics.FillPath(brush, path)
      iCanvas.Graphics.DrawPath(Drawing.Pens.Black, path)
      brush.Dispose()
      path.Dispose()
      Dim sf As New Drawing.StringFormat
      sf.Alignment = Drawing.StringAlignment.Center
      sf.LineAlignment = Drawing.StringAlignment.Center
      ' Labels and tick marks are drawn after the fill so they stay on top of it.
      For i As Integer = 0 To textvalues.Count - 1
        iCanvas.Graphics.DrawString(textvalues(i), EH_FontServer.Small, Drawing.Brushes.Black, textrect(i), sf)
      Next
      For Each x As Integer In textdex
        ' Draws 3-pixel tick marks on the baseline at each drawn bar's right edge; textdex holds
        ' these x positions.
        iCanvas.Graphics.DrawLine(Drawing.Pens.Black, x, rec.Bottom - 3, x, rec.Bottom)
      Next
    End Sub
    Protected Sub RenderPercentLines(ByVal iCanvas As EH_Canvas, ByVal rec As Drawing.Rectangle, ByVal series As Double())
      Dim line As Drawing.Pen = New Drawing.Pen(Drawing.Color.FromArgb(100, Drawing.Color.Black))
      line.DashPattern = New Single() {2, 2}
      ' Numbers appear only for the full graph, and are also dropped below 50% zoom.
      Dim usenumbers As Boolean = Not Me.DrawSimpleGraph
      If iCanvas.Viewport.Zoom < 0.5F Then usenumbers = False
      For i As Integer = 0 To series.GetUpperBound(0)
        ' Each tick is placed relative to the top tick, so the last value lands on rec.Top. For
        ' example, tick 0.15 of top 0.2 in a 115-pixel rectangle with bottom 120 gives 0.75 × 115
        ' = 86.25, drawn at y 34.
        Dim pos As Double = series(i) / series(series.Length - 1)
        Dim ypos As Integer = CInt(rec.Bottom - (pos * rec.Height))
        iCanvas.Graphics.DrawLine(line, rec.Left, ypos, rec.Right, ypos)
        If usenumbers Then
          Dim s As String = String.Format("{0}%", Math.Round(series(i) * 100, 1))
          Dim rc As Drawing.SizeF = EH_FontServer.MeasureString(s, EH_FontServer.Small)
          ' The label is right-aligned against rec.Left, inside the left margin, and held so it
          ' never rises above the content box top.
          iCanvas.Graphics.DrawString(s, EH_FontServer.Small, Drawing.Brushes.Black, rec.Left - rc.Width, Math.Max(ypos - (0.5F * rc.Height), Me.m_contentbox.Top))
        End If
      Next
      If usenumbers Then
        ' Prints the first bar's minimum under the bottom-left and the last bar's maximum
        ' right-aligned under the bottom-right, inside the bottom margin. Values are rounded to 4
        ' decimals with at least one shown. Text longer than 10 characters falls back to plain
        ' ToString, e.g. 1E+20 instead of a 23-character digit string.
        Dim s As String = String.Format("{0:0.0####}", Math.Round(Me.m_Owner.Bars(0).m_min, 4))
        If s.Length > 10 Then s = Math.Round(Me.m_Owner.Bars(0).m_min, 4).ToString
        Dim rc As Drawing.SizeF = EH_FontServer.MeasureString(s, EH_FontServer.Small)
        iCanvas.Graphics.DrawString(s, EH_FontServer.Small, Drawing.Brushes.Black, CType(rec.Left, Single), CType(rec.Bottom + 2, Single))
        s = String.Format("{0:0.0####}", Math.Round(Me.m_Owner.Bars(Me.m_Owner.Bars.Count - 1).m_max, 4))
        If s.Length > 10 Then s = Math.Round(Me.m_Owner.Bars(Me.m_Owner.Bars.Count - 1).m_max, 4).ToString
        rc = EH_FontServer.MeasureString(s, EH_FontServer.Small)
        iCanvas.Graphics.DrawString(s, EH_FontServer.Small, Drawing.Brushes.Black, CType(rec.Right, Single) - rc.Width, CType(rec.Bottom + 2, Single))
      End If
      line.Dispose()
    End Sub
#End Region
#End Region

  End Class
End Namespace
