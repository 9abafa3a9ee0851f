' Resizable attributes that draw the bar graph into the status area. Layout sets the state from
' the current location and the 110 by 110 minimum size. Render works on the Objects channel only
' and only when zoomed in beyond 0.5. It draws, in order, the background fill, the bars, the
' outline, the resize tabs and the guide lines. While drawing the bars it stores each bar's screen
' rectangle back on the owner's bar data.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Special

  Public Class GH_BarGraphAttributes
    Inherits GH_ResizableAttributes(Of GH_BarGraph)

    Public Sub New(ByVal owner As GH_BarGraph)
      MyBase.New(owner)
    End Sub

#Region " Methods "


    Protected Overrides Sub Layout()
      MyBase.Layout()

      ' The base layout runs first, then SetupState gets a rectangle at the current bounds
      ' location with the minimum size.
      SetupState(New RectangleF(Bounds.Location, MinimumSize))



    End Sub

#End Region

#Region " Properties "

    Public Overrides ReadOnly Property PathName As String
      Get
        ' A fixed "Rack" path name; it matches the "rack" name that GH_ComponentAttributes
        ' compares against when filtering mouse buttons.
        Return "Rack"
      End Get
    End Property

    Protected Overrides ReadOnly Property MinimumSize() As Size
      Get
        Return (New Size(110, 110))
      End Get
    End Property

    Protected Overrides ReadOnly Property SizingBorders() As Padding
      Get
        ' Padding order is left, top, right, bottom, so the bottom sizing border is 80 and the
        ' other three are 10.
        Return (New Padding(10, 10, 10, 80))
      End Get
    End Property

#End Region

#Region " Rendering "

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      MyBase.Render(canvas, graphics, channel)

      If Not (channel = GH_CanvasChannel.Objects) Then Return
      ' At zoom 0.5 or below, only the base rendering appears.
      If canvas.Viewport.Zoom <= 0.5 Then Return

      Dim rec As RectangleF = StatusBounds
      Dim fact As Double = Owner.MaxBar.NormalisedValue

      ' The order sets the layering: fill at the back, bars over it, outline over the bars, then
      ' tabs and guide lines on top.
      RenderAreaFill(canvas, GH_Convert.ToRectangle(rec))
      RenderGraphBars(canvas, GH_Convert.ToRectangle(rec), fact)

      RenderAreaOutline(canvas, GH_Convert.ToRectangle(rec))

      RenderResizeTabs(graphics, canvas.Viewport.Zoom)
      RenderPercentLines(canvas, GH_Convert.ToRectangle(rec), New Double() {0.25, 0.333, 0.5, 0.666, 0.75})
    End Sub
    Protected Sub RenderAreaFill(ByVal canvas As GH_Canvas, ByVal rec As Rectangle)
      Dim col As Color = GH_Skin.graph_back_fill
      ' The skin's background colour is used at alpha 220, so the canvas shows through slightly.
      Using SolidBrush As SolidBrush = New SolidBrush(Color.FromArgb(220, col))

        canvas.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        Dim i_rec As Rectangle = GH_ResizableAttributes(Of GH_BarGraph).inner_bounds(rec, 1)
        canvas.Graphics.FillRectangle(SolidBrush, i_rec)
        canvas.Graphics.SmoothingMode = SmoothingMode.None

      End Using
    End Sub
    Protected Sub RenderAreaOutline(ByVal canvas As GH_Canvas, ByVal rec As Rectangle)
      Dim outer As Color = GH_Skin.graph_back_outline
      Dim inner As Color = GH_Skin.graph_back_inline

      ' The outer rounded border is stroked with a 2.5 pen. The inner border, built from the
      ' rectangle inset by 5, is stroked with a 1 pen.
      Using frr As GraphicsPath = GH_GraphicsUtil.RoundedBorder(rec, 2, 4, 4)
        Using fra As GraphicsPath = GH_GraphicsUtil.RoundedBorder(GH_ResizableAttributes(Of GH_BarGraph).inner_bounds(rec, 5), 0, 0, 4)
          canvas.Graphics.SmoothingMode = SmoothingMode.AntiAlias
          Using pen As Pen = New Pen(outer, 2.5F)

            canvas.Graphics.DrawPath(pen, frr)

          End Using
          Using pen As Pen = New Pen(inner, 1)
            canvas.Graphics.DrawPath(pen, fra)
          End Using
          canvas.Graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.None
        End Using
      End Using

    End Sub
    Protected Sub RenderGraphBars(ByVal canvas As GH_Canvas, ByVal rec As Rectangle, ByVal factor As Double)
      Dim total As Int32 = Owner.BarCount
      ' As long as MaxBarIndex is below BarCount, this is 0; for example 10 bars with max index 3
      ' give max(0, 3 - 9) = 0, so all bars are drawn.
      Dim plus As Int32 = Math.Max(0, Owner.MaxBarIndex - (total - 1))

      For i As Int32 = plus To Math.Min(plus + total, Owner.BarCount) - 1

        Dim j As Int32 = i - plus
        ' Each bar is centred in its slot at Left + (j + 0.5) * Width / total. With width 200 and
        ' 10 bars, bar 2 is centred 50 from the left, with half-width 10.
        Dim cleft As Single = rec.Left + CSng((1.0 / total) * j * rec.Width + 0.5 * rec.Width / total)
        Dim ctop As Single = rec.Bottom - 1
        Dim w_2 As Single = 0.5F * rec.Width / total
        ' Height is the normalised value times the area height, rounded by CInt; 0.5 in a 100-high
        ' area gives a bar 50 high, rising from one unit above the bottom.
        Dim width As Int32 = CInt((Owner.Bars(i).NormalisedValue * rec.Height))

        ' The rectangle is kept on the bar data, so the bar's drawn position is still available
        ' after rendering.
        Owner.Bars(i).ScreenBox = New RectangleF(cleft - w_2, ctop - width, 2 * w_2, width)

        Using SolidBrush As SolidBrush = New SolidBrush(Owner.Bars(i).GraphColour)

          canvas.Graphics.SmoothingMode = SmoothingMode.HighQuality
          canvas.Graphics.FillRectangle(SolidBrush, Rectangle.Round(Owner.Bars(i).ScreenBox))
          canvas.Graphics.SmoothingMode = SmoothingMode.None

        End Using
      Next i


    End Sub
    Protected Sub RenderPercentLines(ByVal canvas As GH_Canvas, ByVal rec As Rectangle, ByVal series() As Double)

      Using P As Pen = New Pen(Color.FromArgb(96, GH_Skin.graph_back_inline), 1.0F)

        For i As Int32 = 0 To 4
          ' Each line sits at fraction s up from the bottom of the area inset by 1. With height
          ' 102 and s = 0.25, the line is at Top + 1 + 100 * 0.75 = Top + 76. Only the first five
          ' entries of series are read.
          Dim t As Int32 = CInt((rec.Top + 1 + (rec.Height - 2) * (1.0 - series(i))))
          canvas.Graphics.DrawLine(P, rec.Left + 1, t, rec.Right - 1, t)
        Next i

      End Using

    End Sub

#End Region

  End Class
End Namespace
