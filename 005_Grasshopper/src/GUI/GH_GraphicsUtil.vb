' Static drawing helpers for the Grasshopper canvas, built on System.Drawing. They cover colour
' arithmetic that clamps channels to 0..255, highlight boxes, and etched lines, shadows and dents
' made from bell-shaped gradient brushes. They also place icons and images, draw balloon tags, and
' compute box geometry for arcs and view cones. Many methods read g.Transform.Elements(0), the
' horizontal zoom, and use pixel-snapped output at zoom 1 and fractional output otherwise. The
' shared state is the cached UiScale value and two lazily loaded overlay bitmaps; HighlightPen,
' HighlightBrush, CreateColourIcon and the path-returning functions hand their results to the
' caller to dispose.
Imports System.Drawing.Drawing2D

Imports Grasshopper.GUI
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Rhino
Imports System.Drawing.Imaging
Imports System.Text
Imports System.Windows.Forms
Imports System.ComponentModel.Design
Imports My.Resources

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Provides a set of utility fuctions for common, custom rendering in grasshopper.
  ''' This class cannot be inherited.
  ''' </summary>
  Public NotInheritable Class GH_GraphicsUtil
    ''' <summary>
    ''' Don't let anyone instantiate this class.
    ''' </summary>
    Private Sub New()
    End Sub


    ''' <summary>
    ''' Zero, the default for Single, means not yet measured; UiScale fills it on first read and
    ''' keeps it from then on.
    ''' </summary>
    Private Shared _uiScale As Single = Nothing
    Public Shared ReadOnly Property UiScale() As Single
      Get
        ' Recomputed only while the cached value is zero or negative, so after one successful read
        ' the screen is not queried again.
        If _uiScale <= 0 Then
          Try
            _uiScale = Eto.Forms.Screen.PrimaryScreen.LogicalPixelSize
            ' A logical pixel size within 5% of 1 is treated as exactly 1, so icons are not
            ' resampled by a hair; 1.04 becomes 1.0, but 1.25 is kept.
            If _uiScale > 0.95 AndAlso _uiScale < 1.05 Then
              _uiScale = 1.0F
            End If
          Catch ex As Exception
            ' If the screen query throws, the scale falls back to 2, and that value is cached like
            ' a measured one.
            _uiScale = 2.0F
          End Try
        End If
        Return _uiScale
      End Get
    End Property

    ''' <summary>
    ''' Constructs the default highlight pen used for rendering.
    ''' </summary>
    ''' <returns>A highglight pen. This is a new instance, dispose of it when you're done with it.</returns>
    Public Shared Function HighlightPen() As Pen
      ' Half-transparent blue pen of width 1 in world units, so its on-screen thickness follows
      ' the canvas zoom.
      Return New Pen(System.Drawing.Color.FromArgb(128, 40, 115, 155), 1)
    End Function

    ''' <summary>
    ''' Constructs the default highlight brush used for rendering.
    ''' </summary>
    ''' <returns>A highlight brush. This is a new instance, dispose of it when you're done with it.</returns>
    Public Shared Function HighlightBrush() As Brush
      Return New SolidBrush(System.Drawing.Color.FromArgb(128, 145, 200, 240))
    End Function

    ''' <summary>
    ''' Renders a standard highlight box.
    ''' </summary>
    ''' <param name="g">Graphics interface.</param>
    ''' <param name="box">Area of highlight.</param>
    ''' <param name="cornerRadius">Corner radius of rectangle.</param>
    Public Shared Sub RenderHighlightBox(g As System.Drawing.Graphics, box As Rectangle, cornerRadius As Integer)
      ' Delegates with both fill and edge enabled.
      RenderHighlightBox(g, box, cornerRadius, True, True)
    End Sub

    ''' <summary>
    ''' Renders a standard highlight box.
    ''' </summary>
    ''' <param name="g">Graphics interface.</param>
    ''' <param name="box">Area of highlight.</param>
    ''' <param name="cornerRadius">Corner radius of rectangle.</param>
    ''' <param name="drawFill">Render the inside of the rectangle.</param>
    ''' <param name="drawEdge">Render the outline of the rectangle.</param>
    Public Shared Sub RenderHighlightBox(g As System.Drawing.Graphics, box As Rectangle, cornerRadius As Integer, drawFill As Boolean, drawEdge As Boolean)
      Dim pen = HighlightPen()
      Dim brush = HighlightBrush()
      ' A zero or negative radius draws a plain rectangle without asking for a rounded path.
      If cornerRadius <= 0 Then
        If drawFill Then g.FillRectangle(brush, box)
        If drawEdge Then g.DrawRectangle(pen, box)
      Else
        Dim path = GH_GDI_Util.FilletRectangle(box, cornerRadius)
        If path Is Nothing Then
          ' When FilletRectangle yields Nothing, the call recurses with radius 0, which takes the
          ' square branch with its own pen and brush; the pen and brush made here are still
          ' disposed below.
          RenderHighlightBox(g, box, 0, drawFill, drawEdge)
        Else
          If drawFill Then g.FillPath(brush, path)
          If drawEdge Then g.DrawPath(pen, path)
          path.Dispose()
        End If
      End If
      pen.Dispose()
      brush.Dispose()
    End Sub

    ''' <summary>
    ''' Explicit-colour overload: a colour with alpha 0 skips that part entirely, so
    ''' Color.Transparent as edge gives a fill-only box. The edge width follows UiScale, for example
    ''' 2 on a scale-2 screen.
    ''' </summary>
    Public Shared Sub RenderHighlightBox(g As Graphics, box As Rectangle, cornerRadius As Integer, fill As Color, edge As Color)
      Dim brush As New SolidBrush(fill)
      Dim pen As New Pen(edge, GH_GraphicsUtil.UiScale)
      If cornerRadius <= 0 Then
        If fill.A > 0 Then g.FillRectangle(brush, box)
        If edge.A > 0 Then g.DrawRectangle(pen, box)
      Else
        Dim path = GH_GDI_Util.FilletRectangle(box, cornerRadius)
        ' Here the square fallback is drawn inline, reusing this brush and pen instead of
        ' recursing.
        If path Is Nothing Then
          If fill.A > 0 Then g.FillRectangle(brush, box)
          If edge.A > 0 Then g.DrawRectangle(pen, box)
        Else
          If fill.A > 0 Then g.FillPath(brush, path)
          If edge.A > 0 Then g.DrawPath(pen, path)
          path.Dispose()
        End If
      End If
      brush.Dispose()
      pen.Dispose()
    End Sub

    ''' <summary>
    ''' Limits an integer channel to [0..255].
    ''' </summary>
    ''' <param name="channel">Integer to modify.</param>
    Public Shared Sub LimitInteger(ByRef channel As Integer)
      ' Clamps in place through ByRef: -12 becomes 0, 300 becomes 255 and 128 is unchanged.
      If channel < 0 Then
        channel = 0
      ElseIf channel > 255 Then
        channel = 255
      End If
    End Sub

    ''' <summary>
    ''' Limits three integer channels to [0..255].
    ''' </summary>
    ''' <param name="r">Red value.</param>
    ''' <param name="g">Green value</param>
    ''' <param name="b">Blue value.</param>
    Public Shared Sub LimitIntegers(ByRef r As Integer, ByRef g As Integer, ByRef b As Integer)
      ' Each channel is clamped on its own; alpha is not involved.
      LimitInteger(r)
      LimitInteger(g)
      LimitInteger(b)
    End Sub

    ''' <summary>
    ''' Applies the same shift to all three channels and keeps alpha.
    ''' </summary>
    Public Overloads Shared Function Colour_Offset(ByVal col As Color, ByVal shift As Integer) As Color
      Return Colour_Offset(col, shift, shift, shift)
    End Function
    Public Overloads Shared Function Colour_Offset(ByVal col As Color, ByVal red_shift As Integer, ByVal green_shift As Integer, ByVal blue_shift As Integer) As Color
      ' Channels are widened to Integer before the shift is added, so results outside 0..255 are
      ' clamped rather than rejected; R = 250 with shift 10 gives 260, then 255.
      Dim ir As Integer = System.Convert.ToInt32(col.R) + red_shift
      Dim ig As Integer = System.Convert.ToInt32(col.G) + green_shift
      Dim ib As Integer = System.Convert.ToInt32(col.B) + blue_shift
      LimitIntegers(ir, ig, ib)
      Return Color.FromArgb(col.A, ir, ig, ib)
    End Function

    ''' <summary>
    ''' Builds an opaque colour from clamped integer channels, so out-of-range input never reaches
    ''' Color.FromArgb, which throws on values outside 0..255.
    ''' </summary>
    Public Shared Function ColourARGB(r As Integer, g As Integer, b As Integer) As Drawing.Color
      LimitIntegers(r, g, b)
      Return Color.FromArgb(r, g, b)
    End Function
    ''' <summary>
    ''' Alpha is clamped as well as the three colour channels.
    ''' </summary>
    Public Shared Function ColourARGB(a As Integer, r As Integer, g As Integer, b As Integer) As Drawing.Color
      LimitIntegers(r, g, b)
      LimitInteger(a)
      Return Color.FromArgb(a, r, g, b)
    End Function
    ''' <summary>
    ''' Channels are given as fractions from 0 to 1, scaled by 255 and rounded half to even by
    ''' Convert.ToInt32. For example, 0.5 gives 127.5 and rounds to 128, while 1.2 gives 306 and
    ''' clamps to 255.
    ''' </summary>
    Public Shared Function ColourARGB(r As Double, g As Double, b As Double) As Drawing.Color
      Dim rr As Integer = Convert.ToInt32(r * 255)
      Dim gg As Integer = Convert.ToInt32(g * 255)
      Dim bb As Integer = Convert.ToInt32(b * 255)
      LimitIntegers(rr, gg, bb)
      Return Color.FromArgb(rr, gg, bb)
    End Function

    ''' <summary>
    ''' Mirrors each RGB channel around 255 and keeps alpha; (200, 10, 128) becomes (55, 245, 127).
    ''' </summary>
    Public Shared Function InvertColour(col As Color) As Color
      Return Color.FromArgb(col.A, 255 - col.R, 255 - col.G, 255 - col.B)
    End Function

    ''' <summary>
    ''' Returns a contrasting shade of the same colour. Colours with HSB brightness below 0.5 are
    ''' lightened by contrast and the rest are darkened; with the default 30, a dark colour gains 30
    ''' on each channel.
    ''' </summary>
    Public Shared Function ForegroundColour(col As Color, Optional contrast As Integer = 30) As Color
      If col.GetBrightness() < 0.5F Then
        Return OffsetColour(col, contrast)
      Else
        Return OffsetColour(col, -contrast)
      End If
    End Function

    ''' <summary>
    ''' Gives the same result as the single-shift Colour_Offset.
    ''' </summary>
    Public Shared Function OffsetColour(col As Color, shift As Integer) As Color
      Dim rr As Integer = Convert.ToInt32(col.R) + shift
      Dim gg As Integer = Convert.ToInt32(col.G) + shift
      Dim bb As Integer = Convert.ToInt32(col.B) + shift
      LimitIntegers(rr, gg, bb)
      Return Color.FromArgb(col.A, rr, gg, bb)
    End Function
    ''' <summary>
    ''' Per-channel shifts, each clamped on its own; alpha is kept.
    ''' </summary>
    Public Shared Function OffsetColour(col As Color, redShift As Integer, greenShift As Integer, blueShift As Integer) As Color
      Dim rr As Integer = Convert.ToInt32(col.R) + redShift
      Dim gg As Integer = Convert.ToInt32(col.G) + greenShift
      Dim bb As Integer = Convert.ToInt32(col.B) + blueShift
      LimitIntegers(rr, gg, bb)
      Return Color.FromArgb(col.A, rr, gg, bb)
    End Function
    ''' <summary>
    ''' Multiplies RGB by factor and keeps alpha. A factor above 1 brightens and saturates (200 ×
    ''' 1.4 = 280, clamped to 255); a factor of 0 gives black.
    ''' </summary>
    Public Shared Function ScaleColour(col As Color, factor As Double) As Color
      Dim rr As Integer = Convert.ToInt32(col.R * factor)
      Dim gg As Integer = Convert.ToInt32(col.G * factor)
      Dim bb As Integer = Convert.ToInt32(col.B * factor)
      LimitIntegers(rr, gg, bb)
      Return Color.FromArgb(col.A, rr, gg, bb)
    End Function

    ''' <summary>Same as BlendInteger, for a result used as a colour channel or alpha.</summary>
    Public Shared Function BlendByte(t0 As Double, t1 As Double, a0 As Integer, a1 As Integer, t As Double) As Integer
      Return BlendInteger(t0, t1, a0, a1, t)
    End Function
    ''' <summary>
    ''' Interpolates linearly from a0 at t0 to a1 at t1 and holds the end values outside that
    ''' interval.
    ''' </summary>
    Public Shared Function BlendInteger(t0 As Double, t1 As Double, a0 As Integer, a1 As Integer, t As Double) As Integer
      ' A reversed interval is normalised by swapping both the parameters and their values, so
      ' (10, 0, 200, 0) behaves like (0, 10, 0, 200).
      If t0 > t1 Then
        Dim d As Double = t0
        t0 = t1
        t1 = d
        Dim i As Integer = a0
        a0 = a1
        a1 = i
      End If

      ' Outside the interval the end value is returned as given; only interpolated results are
      ' limited to 0..255.
      If t <= t0 Then
        Return a0
      ElseIf t >= t1 Then
        Return a1
      ElseIf t0 = t1 Then
        Return Convert.ToInt32(0.5 * (a0 + a1))
      Else
        ' Maps t to a fraction of the interval. With t0 = 0, t1 = 10, a0 = 0, a1 = 200 and t =
        ' 2.5, the fraction is 0.25 and the result is 50.
        t = (t - t0) / (t1 - t0)
        Dim ai As Integer = Convert.ToInt32(a0 + t * (a1 - a0))
        If ai < 0 Then ai = 0
        If ai > 255 Then ai = 255
        Return ai
      End If
    End Function

    ''' <summary>
    ''' Fades col's alpha from 0 at t0 to its full value at t1; equal t0 and t1 return col
    ''' unchanged.
    ''' </summary>
    Public Shared Function FadeColour(t0 As Double, t1 As Double, t As Double, col As Color) As Color
      If t1 = t0 Then
        Return col
      Else
        ' Negating all three values turns a descending interval into an ascending one while
        ' keeping t's relative place. t0 = 10, t1 = 0, t = 2 become -10, 0, -2, giving a fraction
        ' of 0.8.
        If t0 > t1 Then
          t0 *= -1.0
          t1 *= -1.0
          t *= -1.0
        End If
        If t <= t0 Then
          Return Color.Transparent
        ElseIf t >= t1 Then
          Return col
        Else
          t = (t - t0) / (t1 - t0)
          ' Only alpha is scaled; A = 200 at fraction 0.8 becomes 160.
          Return Color.FromArgb(Convert.ToInt32(col.A * t), col.R, col.G, col.B)
        End If
      End If
    End Function

    ''' <summary>
    ''' Composites top over bottom: RGB moves toward top by top's opacity, and alpha is the sum
    ''' capped at 255. Opaque black under white with A = 128 gives about 0.502, so RGB is about 128
    ''' and alpha is min(383, 255) = 255.
    ''' </summary>
    Public Shared Function BlendColour(bottom As Color, top As Color) As Color
      Dim alpha As Double = top.A / 255.0
      Dim a As Integer = Convert.ToInt32(Math.Min(CInt(bottom.A) + top.A, 255))
      ' CInt makes the difference an Integer, so it can go negative when top is darker than
      ' bottom.
      Dim r As Integer = Convert.ToInt32(bottom.R + (alpha * (CInt(top.R) - bottom.R)))
      Dim g As Integer = Convert.ToInt32(bottom.G + (alpha * (CInt(top.G) - bottom.G)))
      Dim b As Integer = Convert.ToInt32(bottom.B + (alpha * (CInt(top.B) - bottom.B)))
      Return ColourARGB(a, r, g, b)
    End Function

    ''' <summary>
    ''' Interpolates all four channels linearly: factor 0 gives bottom, 1 gives top and 0.5 the
    ''' midpoint. Values outside 0..1 extrapolate and are then clamped by ColourARGB.
    ''' </summary>
    Public Shared Function BlendColour(bottom As Color, top As Color, factor As Double) As Color
      Dim a As Integer = Convert.ToInt32(bottom.A + (factor * (CInt(top.A) - bottom.A)))
      Dim r As Integer = Convert.ToInt32(bottom.R + (factor * (CInt(top.R) - bottom.R)))
      Dim g As Integer = Convert.ToInt32(bottom.G + (factor * (CInt(top.G) - bottom.G)))
      Dim b As Integer = Convert.ToInt32(bottom.B + (factor * (CInt(top.B) - bottom.B)))
      Return ColourARGB(a, r, g, b)
    End Function

    ''' <summary>
    ''' Fills area with color, its alpha multiplied by alpha/255; a checker pattern goes underneath
    ''' whenever color is not fully opaque, so the transparency shows.
    ''' </summary>
    Friend Shared Sub RenderSolidBackground(graphics As Graphics, area As RectangleF, alpha As Integer, color As Color)
      If color.A <> 255 Then RenderCheckerBackground(graphics, area, alpha)
      Dim alphaFactor = alpha / 255.0F
      ' Color A = 200 with alpha 128 gives 200 × 0.502 = 100.4, truncated by CInt after rounding
      ' to 100.
      Using brush = New SolidBrush(color.FromArgb(CInt(color.A * alphaFactor), color))
        graphics.FillRectangle(brush, area)
      End Using
    End Sub

    ''' <summary>
    ''' Tiles the checker bitmap over area, faded to alpha/255 when alpha is below 255.
    ''' </summary>
    Friend Shared Sub RenderCheckerBackground(graphics As Graphics, area As RectangleF, alpha As Integer)
      Dim bounds = area
      ' The tile origin is moved to the centre of area, so the pattern sits symmetrically wherever
      ' area lies.
      Dim cx = Convert.ToInt32(0.5 * (bounds.Left + bounds.Right))
      Dim cy = Convert.ToInt32(0.5 * (bounds.Top + bounds.Bottom))
      Dim uz = 1.5F ' magnification factor
      Dim mz = 1.0F / uz ' image scale factor
      ' At alpha 255 the resource bitmap is used directly and is not disposed here.
      Dim map As Bitmap = My.Resources.Res_GUI.Alpha_Background_20x20
      If alpha < 255 Then
        Dim tmap = New Bitmap(map.Width, map.Height)
        Using gcanvas = Graphics.FromImage(tmap)
          ' Setting Matrix33 of an otherwise identity ColorMatrix scales only the alpha channel,
          ' giving a faded copy of the tile.
          Dim factor As Single = alpha / 255.0F
          Dim cm As New ColorMatrix
          cm.Matrix33 = factor
          Using ia = New ImageAttributes
            ia.SetColorMatrix(cm)
            gcanvas.DrawImage(map, New Rectangle(0, 0, tmap.Width, tmap.Height), 0, 0, map.Width, map.Height, GraphicsUnit.Pixel, ia)
          End Using
        End Using
        map = tmap
      End If
      ' The brush is translated to the centre first, then scaled, so each tile pixel covers 1/1.5
      ' of a unit around that centre.
      Using brush = New TextureBrush(map, WrapMode.Tile)
        brush.TranslateTransform(cx, cy)
        brush.ScaleTransform(mz, mz)
        graphics.FillRectangle(brush, bounds)
      End Using
      ' Only the faded copy made above is disposed; at alpha 255, map still refers to the resource
      ' bitmap.
      If alpha < 255 Then map.Dispose()
    End Sub


    ''' <summary>
    ''' Gets the distance between two points.
    ''' </summary>
    Public Shared Function Distance(a As PointF, b As PointF) As Single
      ' Square root of DistanceS, narrowed to Single; (0, 0) and (3, 4) give 5.
      Return Math.Sqrt(DistanceS(a, b))
    End Function
    ''' <summary>
    ''' Gets the squared distance between two points.
    ''' Squared distance is faster to calculate but it varies at a squared rate when compared with actual distance.
    ''' </summary>
    Public Shared Function DistanceS(a As PointF, b As PointF) As Single
      Return (a.X - b.X) * (a.X - b.X) + (a.Y - b.Y) * (a.Y - b.Y)
    End Function
    ''' <summary>
    ''' Verifies if a point is included in an ellipse defined by its bounds.
    ''' </summary>
    Public Shared Function IsPointInEllipse(ellipse As RectangleF, point As PointF) As Boolean
      ' Degenerate bounds contain no point, which also keeps the divisions below away from zero.
      If ellipse.Width <= 0.0F Then Return False
      If ellipse.Height <= 0.0F Then Return False
      Dim cx = 0.5 * (ellipse.Left + ellipse.Right)
      Dim cy = 0.5 * (ellipse.Top + ellipse.Bottom)
      ' Divides the offsets by the semi-axes so the ellipse becomes a unit circle. Bounds (0, 0,
      ' 20, 10) and point (15, 5) give xx = 0.5 and yy = 0, so the sum is 0.25 and the point is
      ' inside; points on the boundary count as inside.
      Dim xx = (point.X - cx) / (ellipse.Width * 0.5)
      Dim yy = (point.Y - cy) / (ellipse.Height * 0.5)
      Return (xx * xx + yy * yy) <= 1
    End Function
    ''' <summary>
    ''' The Single overload rounds coordinates to integers and passes alpha as the light line's
    ''' alpha, with the dark line fixed at 35; the Integer overload defaults the light alpha to 200.
    ''' </summary>
    Public Shared Sub EtchHorizontal(g As Graphics, x0 As Single, x1 As Single, y As Single, Optional alpha As Integer = 50)
      EtchHorizontal(g, Convert.ToInt32(x0), Convert.ToInt32(x1), Convert.ToInt32(y), alpha, 35)
    End Sub
    Public Shared Sub EtchHorizontal(g As Graphics, x0 As Integer, x1 As Integer, y As Integer, Optional alphaLight As Integer = 200, Optional alphaDark As Integer = 35)
      Dim dark As New Pen(Color.FromArgb(Convert.ToInt32(alphaDark), Color.Black))
      Dim light As New Pen(Color.FromArgb(alphaLight, Color.White))
      ' The dark line lies one pixel above y and the light line on y, giving an engraved groove.
      g.DrawLine(dark, x0, y - 1, x1, y - 1)
      g.DrawLine(light, x0, y, x1, y)
      dark.Dispose()
      light.Dispose()
    End Sub
    Public Shared Sub EtchFadingHorizontal(g As Graphics, x0 As Integer, x1 As Integer, y As Integer, Optional alphaLight As Integer = 200, Optional alphaDark As Integer = 35)
      ' The gradient box is two pixels tall around y, so it encloses both lines.
      Dim box = Rectangle.FromLTRB(x0, y - 1, x1, y + 1)
      Dim brushDark As New LinearGradientBrush(box, Color.FromArgb(0, Color.Black), Color.FromArgb(alphaDark, Color.Black), LinearGradientMode.Horizontal)
      Dim brushLight As New LinearGradientBrush(box, Color.FromArgb(0, Color.White), Color.FromArgb(alphaLight, Color.White), LinearGradientMode.Horizontal)
      brushDark.WrapMode = WrapMode.TileFlipXY
      brushLight.WrapMode = WrapMode.TileFlipXY
      ' A bell shape at 0.5 puts full alpha midway between x0 and x1 and zero at both ends;
      ' TileFlipXY mirrors the gradient instead of repeating it outside the box.
      brushDark.SetSigmaBellShape(0.5F)
      brushLight.SetSigmaBellShape(0.5F)
      Dim penDark As New Pen(brushDark)
      Dim penLight As New Pen(brushLight)
      g.DrawLine(penDark, x0, y - 1, x1, y - 1)
      g.DrawLine(penLight, x0, y - 0, x1, y - 0)
      penDark.Dispose()
      penLight.Dispose()
      brushDark.Dispose()
      brushLight.Dispose()
    End Sub
    Public Shared Sub EtchVertical(g As Graphics, x As Single, y0 As Single, y1 As Single, Optional alpha As Integer = 50)
      ' Unlike EtchHorizontal, alpha here drives both lines.
      EtchVertical(g, Convert.ToInt32(x), Convert.ToInt32(y0), Convert.ToInt32(y1), alpha)
    End Sub
    Public Shared Sub EtchVertical(g As Graphics, x As Integer, y0 As Integer, y1 As Integer, Optional alpha As Integer = 50)
      ' The dark line gets 65% of alpha; 50 gives 32.5, which Convert.ToInt32 rounds half to even
      ' to 32.
      Dim dark As New Pen(Color.FromArgb(Convert.ToInt32(0.65F * alpha), Color.Black))
      Dim light As New Pen(Color.FromArgb(alpha, Color.White))
      ' The dark line lies one pixel left of x and the light line on x.
      g.DrawLine(dark, x - 1, y0, x - 1, y1)
      g.DrawLine(light, x, y0, x, y1)
      dark.Dispose()
      light.Dispose()
    End Sub
    ''' <summary>
    ''' Arguments come in the order y0, y1, x, unlike EtchVertical's x, y0, y1; both lines fade
    ''' toward y0 and y1, with full alpha in the middle.
    ''' </summary>
    Public Shared Sub EtchFadingVertical(g As Graphics, y0 As Integer, y1 As Integer, x As Integer, Optional alphaLight As Integer = 200, Optional alphaDark As Integer = 80)
      Dim box = Rectangle.FromLTRB(x - 1, y0, x + 1, y1)
      Dim brushDark As New LinearGradientBrush(box, Color.FromArgb(0, Color.Black), Color.FromArgb(alphaDark, Color.Black), LinearGradientMode.Vertical)
      Dim brushLight As New LinearGradientBrush(box, Color.FromArgb(0, Color.White), Color.FromArgb(alphaLight, Color.White), LinearGradientMode.Vertical)
      brushDark.WrapMode = WrapMode.TileFlipXY
      brushLight.WrapMode = WrapMode.TileFlipXY
      brushDark.SetSigmaBellShape(0.5F)
      brushLight.SetSigmaBellShape(0.5F)
      Dim penDark As New Pen(brushDark)
      Dim penLight As New Pen(brushLight)
      g.DrawLine(penDark, x - 1, y0, x - 1, y1)
      g.DrawLine(penLight, x - 0, y0, x - 0, y1)
      penDark.Dispose()
      penLight.Dispose()
      brushLight.Dispose()
      brushDark.Dispose()
    End Sub
    ''' <summary>
    ''' Uses the same line count on both axes.
    ''' </summary>
    Public Shared Sub Grid(g As Graphics, rec As RectangleF, density As Integer)
      Grid(g, rec, density, density)
    End Sub
    Public Shared Sub Grid(g As Graphics, rec As RectangleF, densityX As Integer, densityY As Integer)
      ' Defaults to a faint white background with translucent black lines.
      Grid(g, rec, densityX, densityY, Color.FromArgb(30, Color.White), Color.FromArgb(40, Color.Black))
    End Sub
    ''' <summary>
    ''' Fills rec with colorBg and draws densityX - 1 vertical and densityY - 1 horizontal lines
    ''' that divide rec evenly. A density of 2 or less draws no lines on that axis.
    ''' </summary>
    Public Shared Sub Grid(g As Graphics, rec As RectangleF, densityX As Integer, densityY As Integer, colorBg As Color, colorWire As Color)
      Dim box = GH_Convert.ToRectangle(rec)
      Dim brushBg As New SolidBrush(colorBg)
      g.FillRectangle(brushBg, box)
      brushBg.Dispose()
      Dim penWire As New Pen(colorWire)
      ' At zoom 1, line positions are rounded to whole pixels for crisp lines; at other zooms they
      ' stay fractional, so the spacing stays even after scaling.
      If g.Transform.Elements(0) = 1.0F Then
        If densityX > 2 Then
          Dim delta = 1.0 / densityX
          ' The loop runs from delta to half a step below 1, so neither border gets a line and
          ' floating-point drift in the step cannot add one at 1.0. Density 4 draws lines at 0.25,
          ' 0.5 and 0.75 of the width.
          For x = delta To 1.0 - 0.5 * delta Step delta
            Dim xx = Convert.ToInt32(rec.X + x * rec.Width)
            g.DrawLine(penWire, xx, box.Y, xx, box.Bottom)
          Next
        End If
        If densityY > 2 Then
          Dim delta = 1.0 / densityY
          For y = delta To 1.0 - 0.5 * delta Step delta
            Dim yy = Convert.ToInt32(rec.Y + y * rec.Height)
            g.DrawLine(penWire, box.X, yy, box.Right, yy)
          Next
        End If
      Else
        If densityX > 2 Then
          Dim delta = 1.0 / densityX
          For x = delta To 1.0 - 0.5 * delta Step delta
            Dim xx = Convert.ToSingle(rec.X + x * rec.Width)
            g.DrawLine(penWire, xx, box.Y, xx, box.Bottom)
          Next
        End If
        If densityY > 2 Then
          Dim delta = 1.0 / densityY
          For y = delta To 1.0 - 0.5 * delta Step delta
            Dim yy = Convert.ToSingle(rec.Y + y * rec.Height)
            g.DrawLine(penWire, box.X, yy, box.Right, yy)
          Next
        End If
      End If
      penWire.Dispose()
    End Sub

    Public Shared Sub ShadowHorizontal(g As Graphics, x0 As Single, x1 As Single, y As Single, Optional size As Single = 10.0F, Optional below As Boolean = True, Optional darkness As Integer = 50)
      ShadowHorizontal(g, Convert.ToInt32(x0), Convert.ToInt32(x1), Convert.ToInt32(y), Convert.ToInt32(size), below, darkness)
    End Sub
    Public Shared Sub ShadowHorizontal(g As Graphics, x0 As Integer, x1 As Integer, y As Integer, Optional size As Integer = 10, Optional below As Boolean = True, Optional darkness As Integer = 50)
      ShadowHorizontal(g, x0, x1, y, size, below, Color.FromArgb(darkness, Color.Black))
    End Sub
    ''' <summary>
    ''' Draws a soft band of height size on one side of the horizontal line at y, darkest at y and
    ''' fading to transparent away from it.
    ''' </summary>
    Public Shared Sub ShadowHorizontal(g As Graphics, x0 As Integer, x1 As Integer, y As Integer, size As Integer, below As Boolean, color As Color)
      ' box spans size above and below y; with the bell shape at 0.5, the gradient peaks at its
      ' middle, which is y.
      Dim box As New Rectangle(Math.Min(x0, x1), y - size, Math.Abs(x1 - x0), 2 * size)
      Dim shadow = box
      shadow.Height = size
      ' With y = 100 and size = 10, box covers 90..110, and the shadow covers 100..110 when below
      ' is true, otherwise 90..100.
      If below Then shadow.Y += size
      Dim shade As New LinearGradientBrush(box, Color.FromArgb(0, color), color, LinearGradientMode.Vertical)
      shade.WrapMode = WrapMode.TileFlipXY
      shade.SetSigmaBellShape(0.5F)
      g.FillRectangle(shade, shadow)
      shade.Dispose()
    End Sub
    Public Shared Sub ShadowVertical(g As Graphics, x As Single, y0 As Single, y1 As Single, Optional size As Single = 10.0F, Optional right As Boolean = True, Optional darkness As Integer = 50)
      ShadowVertical(g, Convert.ToInt32(x), Convert.ToInt32(y0), Convert.ToInt32(y1), Convert.ToInt32(size), right, darkness)
    End Sub
    Public Shared Sub ShadowVertical(g As Graphics, x As Integer, y0 As Integer, y1 As Integer, Optional size As Integer = 10, Optional right As Boolean = True, Optional darkness As Integer = 50)
      ShadowVertical(g, x, y0, y1, size, right, Color.FromArgb(darkness, Color.Black))
    End Sub
    ''' <summary>
    ''' Vertical counterpart: a band of width size to the right of x (or to the left when right is
    ''' False), darkest at x.
    ''' </summary>
    Public Shared Sub ShadowVertical(g As Graphics, x As Integer, y0 As Integer, y1 As Integer, size As Integer, right As Boolean, color As Color)
      Dim box As New Rectangle(x - size, Math.Min(y0, y1), 2 * size, Math.Abs(y1 - y0))
      Dim shadow = box
      shadow.Width = size
      If right Then shadow.X += size
      Dim shade As New LinearGradientBrush(box, Color.FromArgb(0, color), color, LinearGradientMode.Horizontal)
      shade.WrapMode = WrapMode.TileFlipXY
      shade.SetSigmaBellShape(0.5F)
      g.FillRectangle(shade, shadow)
      shade.Dispose()
    End Sub
    ''' <summary>
    ''' Non-positive darkness draws nothing, and values above 255 are clamped before they become an
    ''' alpha.
    ''' </summary>
    Public Shared Sub ShadowRectangle(g As Graphics, rec As Rectangle, Optional size As Integer = 10, Optional darkness As Integer = 50)
      If darkness <= 0 Then Return
      If darkness > 255 Then darkness = 255
      ShadowRectangle(g, rec, size, Color.FromArgb(darkness, Color.Black))
    End Sub
    ''' <summary>
    ''' Each edge casts its shadow inward: the top edge downward, the bottom upward, the left edge
    ''' to the right and the right edge to the left. Where two bands overlap at a corner, it is
    ''' darker.
    ''' </summary>
    Public Shared Sub ShadowRectangle(g As Graphics, rec As Rectangle, size As Integer, color As Color)
      ShadowHorizontal(g, rec.Left, rec.Right, rec.Top, size, True, color)
      ShadowHorizontal(g, rec.Left, rec.Right, rec.Bottom, size, False, color)
      ShadowVertical(g, rec.Left, rec.Top, rec.Bottom, size, True, color)
      ShadowVertical(g, rec.Right, rec.Top, rec.Bottom, size, False, color)
    End Sub
    Public Shared Sub DentHorizontal(g As Graphics, box As Rectangle)
      ' Defaults to edge alpha 100 and fill alpha 30.
      DentHorizontal(g, box, 100, 30)
    End Sub
    ''' <summary>
    ''' Shades a trough across box: the fill is darkest in the middle column and fades to clear at
    ''' left and right, and the top and bottom edge lines fade the same way.
    ''' </summary>
    Public Shared Sub DentHorizontal(g As Graphics, box As Rectangle, alphaEdge As Integer, alphaFill As Integer)
      ' Boxes narrower than 2 or with no height draw nothing; a non-positive alpha skips that
      ' layer.
      If box.Width < 2 OrElse box.Height < 1 Then Return
      If alphaFill > 0 Then
        Dim brushFill As New LinearGradientBrush(box, Color.FromArgb(0, Color.Black), Color.FromArgb(alphaFill, Color.Black), LinearGradientMode.Horizontal)
        brushFill.SetSigmaBellShape(0.5F)
        brushFill.WrapMode = WrapMode.TileFlipXY
        g.FillRectangle(brushFill, box)
        brushFill.Dispose()
      End If
      If alphaEdge > 0 Then
        Dim brushThin As New LinearGradientBrush(box, Color.FromArgb(0, Color.Black), Color.FromArgb(alphaEdge, Color.Black), LinearGradientMode.Horizontal)
        brushThin.SetSigmaBellShape(0.5F)
        brushThin.WrapMode = WrapMode.TileFlipXY
        Dim penThin As New Pen(brushThin, 1.0F)
        g.DrawLine(penThin, box.X, box.Y, box.Right, box.Y)
        ' Bottom - 1 keeps the lower line inside box, because Rectangle.Bottom lies just past the
        ' last row.
        g.DrawLine(penThin, box.X, box.Bottom - 1, box.Right, box.Bottom - 1)
        penThin.Dispose()
        brushThin.Dispose()
      End If
    End Sub
    Public Shared Sub DentVertical(g As Graphics, box As Rectangle)
      DentVertical(g, box, 100, 30)
    End Sub
    ''' <summary>
    ''' Vertical variant: the shading fades toward the top and bottom with its peak in the middle,
    ''' and the edge lines run down the left and right sides.
    ''' </summary>
    Public Shared Sub DentVertical(g As Graphics, box As Rectangle, alphaEdge As Integer, alphaFill As Integer)
      If box.Width < 2 OrElse box.Height < 1 Then Return
      If alphaFill > 0 Then
        Dim brushFill As New LinearGradientBrush(box, Color.FromArgb(0, Color.Black), Color.FromArgb(alphaFill, Color.Black), LinearGradientMode.Vertical)
        brushFill.SetSigmaBellShape(0.5F)
        brushFill.WrapMode = WrapMode.TileFlipXY
        g.FillRectangle(brushFill, box)
        brushFill.Dispose()
      End If
      If alphaEdge > 0 Then
        Dim brushThin As New LinearGradientBrush(box, Color.FromArgb(0, Color.Black), Color.FromArgb(alphaEdge, Color.Black), LinearGradientMode.Vertical)
        brushThin.SetSigmaBellShape(0.5F)
        brushThin.WrapMode = WrapMode.TileFlipXY
        Dim penThin As New Pen(brushThin, 1.0F)
        g.DrawLine(penThin, box.X, box.Y, box.X, box.Bottom)
        ' Right - 1 keeps the line inside box for the same reason as Bottom - 1.
        g.DrawLine(penThin, box.Right - 1, box.Y, box.Right - 1, box.Bottom)
        penThin.Dispose()
        brushThin.Dispose()
      End If
    End Sub
    ''' <summary>
    ''' Draws text rotated to read upward inside rec, filled with colour and lightly outlined.
    ''' </summary>
    Public Shared Sub RenderVerticalString(g As Graphics, text As String, font As Font, colour As Color, rec As RectangleF, format As StringFormat)
      Dim path As New GraphicsPath()
      ' Lays the text out in a box with rec's width and height swapped, anchored at rec's
      ' bottom-left corner. For rec (10, 20, 30, 100), the layout box is (10, 120, 100, 30); after
      ' rotating -90° about (10, 120), it covers x 10..40 and y 20..120.
      path.AddString(text, font.FontFamily, font.Style, font.Size, New RectangleF(rec.X, rec.Bottom, rec.Height, rec.Width), format)
      Dim mat As New Drawing2D.Matrix()
      mat.RotateAt(-90.0F, New PointF(rec.X, rec.Bottom))
      path.Transform(mat)
      mat.Dispose()
      ' The outline pen has 2% of the colour's alpha and width 1.5, and is drawn before the fill,
      ' which covers its inner half.
      Dim penWhite As New Pen(System.Drawing.Color.FromArgb(Convert.ToInt32(0.02 * colour.A), colour), 1.5F)
      Dim brushDark As New SolidBrush(colour)
      g.DrawPath(penWhite, path)
      g.FillPath(brushDark, path)
      brushDark.Dispose()
      penWhite.Dispose()
      path.Dispose()
    End Sub
    <Obsolete("This method is obsolete, use a RenderIcon() overload instead.")>
    Public Shared Sub RenderUnscaledIcon(g As Graphics, icon As Image, cx As Integer, cy As Integer)
      If icon IsNot Nothing Then
        ' Nearest-neighbour sampling keeps the pixels sharp; the previous interpolation mode is
        ' put back after drawing.
        Dim old = g.InterpolationMode
        g.InterpolationMode = InterpolationMode.NearestNeighbor

        Dim width As Single = icon.Width
        Dim height As Single = icon.Height
        Dim trafo As Single
        ' The matrix read from g.Transform is disposed as soon as the scale has been taken from
        ' it.
        Using xform As Drawing2D.Matrix = g.Transform
          trafo = 1.0F / xform.Elements(0)
        End Using
        width *= trafo
        height *= trafo

        Dim x = cx - 0.5F * width
        Dim y = cy - 0.5F * height
        g.DrawImage(icon, x, y, width, height)
        g.InterpolationMode = old
      End If
    End Sub
    <Obsolete("This method is obsolete, use a RenderIcon() overload instead.")>
    Public Shared Sub RenderUnscaledIcon(g As Graphics, icon As Image, cx As Integer, cy As Integer, fade As Double)
      If icon IsNot Nothing Then
        Dim old = g.InterpolationMode
        g.InterpolationMode = InterpolationMode.NearestNeighbor

        Dim width As Single = icon.Width
        Dim height As Single = icon.Height
        Dim trafo As Single
        Using xform As Drawing2D.Matrix = g.Transform
          trafo = 1.0F / xform.Elements(0)
        End Using
        width *= trafo
        height *= trafo

        Dim x = cx - 0.5F * width
        Dim y = cy - 0.5F * height
        If fade < 0.99 Then
          Dim cm = TransparencyMatrix(fade)
          Dim ia As New ImageAttributes
          ia.SetColorMatrix(cm)
          g.DrawImage(icon, GH_Convert.ToRectangle(New RectangleF(x, y, width, height)), 0, 0, icon.Width, icon.Height, GraphicsUnit.Pixel, ia)
          ia.Dispose()
        Else
          g.DrawImage(icon, x, y, width, height)
        End If
        g.InterpolationMode = old
      End If
    End Sub
    <Obsolete("This method is obsolete, use a RenderIcon() overload instead.")>
    Public Shared Sub RenderCenteredIcon(g As Graphics, frame As RectangleF, icon As Image)
      If icon Is Nothing Then Return
      Dim w = icon.Width
      Dim h = icon.Height
      Dim x = Convert.ToInt32(Math.Floor(frame.X + 0.5F * frame.Width - 0.5F * w))
      Dim y = Convert.ToInt32(Math.Floor(frame.Y + 0.5F * frame.Height - 0.5F * h))
      g.DrawImage(icon, x, y, w, h)
    End Sub

    <Obsolete("This method is obsolete, use a RenderIcon() overload instead.")>
    Public Shared Sub RenderCenteredIcon(g As Graphics, frame As RectangleF, icon As Image, scale As Single)
      If icon Is Nothing Then Return
      ' A scale of exactly 1 is handed to RenderIcon, which fits the icon to frame and UiScale
      ' instead of drawing it at native size.
      If scale.Equals(1.0) Then
        Call RenderIcon(g, frame, icon)
        Return
      End If
      ' Otherwise the icon size is multiplied by scale and centred the same way.
      Dim w = icon.Width * scale
      Dim h = icon.Height * scale
      Dim x = Convert.ToInt32(Math.Floor(frame.X + 0.5F * frame.Width - 0.5F * w))
      Dim y = Convert.ToInt32(Math.Floor(frame.Y + 0.5F * frame.Height - 0.5F * h))
      g.DrawImage(icon, x, y, w, h)
    End Sub

    ''' <summary>
    ''' Draws icon centred in frame, scaled by the smaller of its fit-to-frame ratio and UiScale, so
    ''' it never exceeds frame and never grows past the screen scale.
    ''' </summary>
    Public Shared Sub RenderIcon(graphics As Graphics, frame As RectangleF, icon As Image)
      If graphics Is Nothing Then Throw New ArgumentNullException("graphics")

      ' A missing icon draws nothing, and empty icons or frames return just after this.
      If icon Is Nothing Then Return
      Dim iconWidth As Single = icon.Width
      Dim iconHeight As Single = icon.Height
      Dim frameWidth = frame.Width
      Dim frameHeight = frame.Height

      'A big fat bomb in our little puddle...
      If iconWidth <= 0.0F OrElse iconHeight <= 0.0F OrElse frameWidth <= 0.0F OrElse frameHeight <= 0.0F Then Return

      Dim xFit = frameWidth / iconWidth
      Dim yFit = frameHeight / iconHeight
      ' For a 24 × 24 icon in a 40 × 40 frame, the fit is 1.667; with UiScale 1.25, ppi is 1.25,
      ' and with UiScale 2 it is 1.667.
      Dim ppi = System.Math.Min(System.Math.Min(xFit, yFit), UiScale)

      ' Scales near 1 or 2 snap to those values for whole-number magnification, so 1.25 becomes 1
      ' and the icon above is drawn at 24 pixels. 1.667 falls in neither band and is kept, and ppi
      ' below 0.95 shrinks the icon as computed.
      If ppi < 1.5F AndAlso ppi > 0.95F Then ppi = 1.0F
      If ppi < 2.5F AndAlso ppi > 1.95F Then ppi = 2.0F

      Dim centre = New PointF(frame.X + 0.5F * frameWidth, frame.Y + 0.5F * frameHeight)
      Dim width = iconWidth * ppi
      Dim height = iconHeight * ppi
      Dim box = New RectangleF(centre.X - 0.5F * width, centre.Y - 0.5F * height, width, height)

      Dim old = graphics.InterpolationMode
      ' High-quality interpolation handles the fractional scales; the caller's mode is put back
      ' afterwards.
      graphics.InterpolationMode = InterpolationMode.High
      graphics.DrawImage(icon, box)
      graphics.InterpolationMode = old

    End Sub

    ''' <summary>
    ''' Overload with alpha as a fraction from 0 to 1 and the icon at native size, centred and
    ''' floored like the other RenderCenteredIcon overloads; 0.99 and above draws unfaded.
    ''' </summary>
    Public Shared Sub RenderCenteredIcon(g As Graphics, frame As RectangleF, icon As Image, alpha As Double)
      If icon Is Nothing Then Return
      Dim w = icon.Width
      Dim h = icon.Height
      Dim x = Convert.ToInt32(Math.Floor(frame.X + 0.5F * frame.Width - 0.5F * w))
      Dim y = Convert.ToInt32(Math.Floor(frame.Y + 0.5F * frame.Height - 0.5F * h))
      If alpha < 0.99 Then
        Dim m = TransparencyMatrix(alpha)
        Dim a As New ImageAttributes
        a.SetColorMatrix(m)
        g.DrawImage(icon, New Rectangle(x, y, w, h), 0, 0, icon.Width, icon.Height, GraphicsUnit.Pixel, a)
        a.Dispose()
      Else
        g.DrawImage(icon, x, y, w, h)
      End If
    End Sub


    ''' <summary>
    ''' Returns a new 32-bit ARGB bitmap holding a colour swatch; the caller owns it and must
    ''' dispose it.
    ''' </summary>
    Public Shared Function CreateColourIcon(width As Integer, height As Integer, colour As Color) As Bitmap
      Dim icon As New Bitmap(width, height, PixelFormat.Format32bppArgb)
      Dim ig = Graphics.FromImage(icon)
      GH_GraphicsUtil.RenderColourIcon(ig, New Rectangle(0, 0, width, height), colour, 1.0F)
      ig.Dispose()
      Return icon
    End Function

    <Obsolete("Use RenderColourIcon(Graphics, Rectangle, Color, Single) instead.")>
    Public Shared Sub RenderColourIcon(g As Graphics, rec As Rectangle, colour As Color)
      RenderColourIcon(g, rec, colour, 1.0F)
    End Sub

    ''' <summary>
    ''' Draws a colour swatch: a checkerboard under translucent colours, then the colour fill, then
    ''' a white inner border whose bottom-right corner is cut off and filled black.
    ''' </summary>
    Public Shared Sub RenderColourIcon(g As Graphics, rec As Rectangle, colour As Color, scale As Single)
      If colour.A < 255 Then
        ' The rendering origin is moved to the swatch corner, so the hatch pattern lines up with
        ' the swatch rather than with the canvas origin.
        g.RenderingOrigin = rec.Location + New Size(Global_Proc.UiAdjust(2), Global_Proc.UiAdjust(2))
        Dim alpha As New HatchBrush(HatchStyle.LargeCheckerBoard, Color.White, Color.LightGray)
        g.FillRectangle(alpha, rec)
        alpha.Dispose()
      End If
      If colour.A > 0 Then
        Dim fill As New SolidBrush(colour)
        g.FillRectangle(fill, rec)
        fill.Dispose()
      End If
      ' SmoothingMode is changed before g.Save is called, so the Restore below does not put it
      ' back; it stays None for later drawing on g.
      g.SmoothingMode = SmoothingMode.None

      Dim polygon = New PointF(5) {}
      polygon(0) = New PointF(rec.Left, rec.Top)
      polygon(1) = New PointF(rec.Right, rec.Top)
      ' The chamfer is 5 × scale, passed through UiAdjust, cut from the bottom-right corner;
      ' polygon(5) repeats the first point to close the outline.
      polygon(2) = New PointF(rec.Right, rec.Bottom - Global_Proc.UiAdjust((scale * 5.0F)))
      polygon(3) = New PointF(rec.Right - Global_Proc.UiAdjust((scale * 5.0F)), rec.Bottom)
      polygon(4) = New PointF(rec.Left, rec.Bottom)
      polygon(5) = polygon(0)

      Dim upper As Pen = New Pen(System.Drawing.Color.White, Global_Proc.UiAdjust((scale * 4.0F)))
      Dim edge As Pen = New Pen(System.Drawing.Color.Black, Global_Proc.UiAdjust((scale * 2.0F)))
      Dim cachedClip As GraphicsState = g.Save
      ' Each pen is centred on rec's edges, so clipping to rec hides the outer half of each stroke
      ' and keeps the borders inside the swatch.
      g.SetClip(rec)
      g.DrawPolygon(upper, polygon)
      ' The black triangle fills the corner cut off by the chamfer.
      g.FillPolygon(Brushes.Black, New PointF() {polygon(2), polygon(3), New Drawing.Point(rec.Right, rec.Bottom)})
      g.DrawPolygon(edge, polygon)
      g.Restore(cachedClip)
      upper.Dispose()
      edge.Dispose()

    End Sub

    ''' <summary>
    ''' The overlay bitmaps are loaded from resources on first use and reused on every later call.
    ''' </summary>
    Private Shared _obsoleteOverlay As Bitmap
    Private Shared _nocompliantOverlay As Bitmap

    Public Shared Sub RenderObjectOverlay(graphics As Graphics, obj As IGH_DocumentObject, target As RectangleF)
      ' Document objects pass only the obsolete flag; the fourth argument is always False here.
      RenderObjectOverlay(graphics, target, obj.Obsolete, False)
    End Sub
    Public Shared Sub RenderObjectOverlay(graphics As Graphics, obj As IGH_ObjectProxy, target As RectangleF)
      ' Proxies pass Not SDKCompliant as the fourth argument.
      RenderObjectOverlay(graphics, target, obj.Obsolete, Not obj.SDKCompliant)
    End Sub
    ''' <summary>
    ''' When the fourth argument is True, the non-compliant overlay is drawn and the obsolete flag
    ''' is ignored. Otherwise the obsolete overlay appears only when obsolete and
    ''' CentralSettings.CanvasObsoleteTags are both set. Neither overlay is drawn below zoom 0.8.
    ''' </summary>
    Private Shared Sub RenderObjectOverlay(graphics As Graphics, target As RectangleF, obsolete As Boolean, compliant As Boolean)
      If compliant Then
        If graphics.Transform.Elements(0) >= 0.8 Then
          If _nocompliantOverlay Is Nothing Then _nocompliantOverlay = Res_Overlay.NonCompliantOverlay_24x24
          RenderIcon(graphics, target, _nocompliantOverlay)
        End If
      Else
        If obsolete AndAlso CentralSettings.CanvasObsoleteTags AndAlso
         graphics.Transform.Elements(0) >= 0.8 Then
          If _obsoleteOverlay Is Nothing Then _obsoleteOverlay = Res_Overlay.Obsolete_Overlay_24x24
          RenderIcon(graphics, target, _obsoleteOverlay)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Maps an integer alpha to a fraction; 128 gives about 0.502.
    ''' </summary>
    Public Shared Function TransparencyMatrix(alpha As Integer) As ColorMatrix
      Return TransparencyMatrix(alpha / 255.0)
    End Function
    ''' <summary>
    ''' Builds an identity colour matrix whose alpha factor is fade clamped to 0..1; RGB passes
    ''' through unchanged.
    ''' </summary>
    Public Shared Function TransparencyMatrix(fade As Double) As ColorMatrix
      ' Negative fades become 0, and fades above 1 become 1.
      If fade < 0 Then fade = 0 Else If fade > 1 Then fade = 1
      Return New ColorMatrix With {.Matrix00 = 1, .Matrix11 = 1, .Matrix22 = 1, .Matrix33 = fade, .Matrix44 = 1}
    End Function

    Public Shared Sub RenderFadedImage(graphics As Graphics, image As Image, destination As Rectangle, alpha As Integer)
      ' Converts alpha from 0..255 to a fraction; 51 gives 0.2.
      RenderFadedImage(graphics, image, destination, alpha / 255.0)
    End Sub
    ''' <summary>
    ''' Stretches image over destination, faded by fade.
    ''' </summary>
    Public Shared Sub RenderFadedImage(graphics As Graphics, image As Image, destination As Rectangle, fade As Double)
      If graphics Is Nothing Then Throw New ArgumentNullException("graphics")
      If image Is Nothing Then Return
      ' Fades of 0.02 or less are treated as invisible and skipped, and fades of 0.99 or more are
      ' drawn without a colour matrix.
      If fade <= 0.02 Then Return
      If fade >= 0.99 Then
        graphics.DrawImage(image, destination, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel)
      Else
        Dim cm = TransparencyMatrix(fade)
        Dim ia As New ImageAttributes
        ia.SetColorMatrix(cm)
        graphics.DrawImage(image, destination, 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, ia)
        ia.Dispose()
      End If
    End Sub

    ''' <summary>
    ''' Draws a warning sign, a triangle with rounded corners inscribed in the circle of radius
    ''' around center, with an orange fill, a white glare along the outline and a black edge, all
    ''' scaled by alpha.
    ''' </summary>
    Public Shared Sub RenderWarningIcon(graphics As Graphics, center As PointF, radius As Single, alpha As Integer)
      If alpha <= 0 Then Return
      ' Non-positive alpha draws nothing, and alpha above 255 is clamped.
      If alpha > 255 Then alpha = 255
      Dim bounds As RectangleF = RectangleF.FromLTRB(center.X - radius, center.Y - radius, center.X + radius, center.Y + radius)
      Dim outline = WarningIconOutline(center, radius)
      Dim topCol = System.Drawing.Color.FromArgb(alpha, 255, 155, 0)
      ' The glare alpha is 200/255 of alpha: 255 gives 200, and 100 gives 78.4, rounded to 78.
      Dim glareOn = System.Drawing.Color.FromArgb(System.Convert.ToInt32(alpha / 255.0 * 200.0), Color.White)
      Dim glareOff = System.Drawing.Color.FromArgb(0, System.Drawing.Color.White)

      ' Both gradient stops are the same colour, so the fill is a uniform orange.
      Dim fill As New LinearGradientBrush(bounds, topCol, topCol, LinearGradientMode.Vertical)
      fill.WrapMode = WrapMode.TileFlipXY
      graphics.FillPath(fill, outline)
      fill.Dispose()

      ' The glare is skipped when faint; icon alphas of 7 or less give a glare alpha of 5 or less.
      If glareOn.A > 5 Then
        Dim glareBnds = bounds
        ' The glare gradient box is 5 units shorter than bounds and fades from white at the top to
        ' clear.
        glareBnds.Height -= 5.0F
        Dim glare = New LinearGradientBrush(glareBnds, glareOn, glareOff, LinearGradientMode.Vertical)
        glare.WrapMode = WrapMode.TileFlipXY
        Dim glarePen = New Pen(glare, 3.0F)
        ' CompoundArray {0.5, 1} draws only one 1.5-unit stripe out of the 3-unit pen width.
        glarePen.CompoundArray = New Single() {0.5F, 1.0F}
        graphics.DrawPath(glarePen, outline)
        glarePen.Dispose()
        glare.Dispose()
      End If

      ' The black outline is drawn last, over the fill and the glare.
      Dim penBlk = New Pen(System.Drawing.Color.FromArgb(alpha, System.Drawing.Color.Black), 1.0F)
      graphics.DrawPath(penBlk, outline)
      penBlk.Dispose()
      outline.Dispose()
    End Sub
    ''' <summary>
    ''' Builds the rounded triangle used by RenderWarningIcon.
    ''' </summary>
    Private Shared Function WarningIconOutline(center As PointF, radius As Single) As GraphicsPath
      Dim circle As Circle = New Circle(New Point3d(center.X, center.Y, 0), radius)
      Dim arc1 As Double = -System.Math.PI / 2
      ' The three vertex angles are -90°, +30° and -210° (that is, +150°); -90° gives (center.X,
      ' center.Y - radius), which is the top of the circle on screen.
      Dim arc2 As Double = arc1 + 2.0 * System.Math.PI / 3.0
      Dim arc3 As Double = arc1 - 2.0 * System.Math.PI / 3.0
      ' Each vertex is replaced by two circle points 0.1 radians on either side of it, and the
      ' pair is joined by an arc.
      Dim d1 As Double = 0.1
      Dim p11 As Point3d = circle.PointAt(arc1 - d1)
      Dim p12 As Point3d = circle.PointAt(arc1 + d1)
      Dim p21 As Point3d = circle.PointAt(arc2 - d1)
      Dim p22 As Point3d = circle.PointAt(arc2 + d1)
      Dim p31 As Point3d = circle.PointAt(arc3 - d1)
      Dim p32 As Point3d = circle.PointAt(arc3 + d1)
      Dim pp11 As PointF = GH_Convert.ToPointF(p11)
      Dim pp12 As PointF = GH_Convert.ToPointF(p12)
      Dim pp21 As PointF = GH_Convert.ToPointF(p21)
      Dim pp22 As PointF = GH_Convert.ToPointF(p22)
      Dim pp31 As PointF = GH_Convert.ToPointF(p31)
      Dim pp32 As PointF = GH_Convert.ToPointF(p32)
      Dim path As GraphicsPath = New GraphicsPath
      path.AddLine(pp32, pp11)
      ' Each corner arc takes the direction of the preceding straight edge as its tangent, so the
      ' edge and the arc meet smoothly; AppendArc falls back to a straight line if no arc fits.
      AppendArc(pp11, pp12, New SizeF(pp11.X - pp32.X, pp11.Y - pp32.Y), path)
      path.AddLine(pp12, pp21)
      AppendArc(pp21, pp22, New SizeF(pp21.X - pp12.X, pp21.Y - pp12.Y), path)
      path.AddLine(pp22, pp31)
      AppendArc(pp31, pp32, New SizeF(pp31.X - pp22.X, pp31.Y - pp22.Y), path)
      path.CloseFigure()
      Return path
    End Function

    ''' <summary>
    ''' Draws a capsule-shaped bar with a vertical gradient from a brighter (1.4×) to a darker
    ''' (0.6×) version of colour, a white highlight over the top half and a dark outline at 0.2×.
    ''' </summary>
    Public Shared Sub RenderRoundBar(graphics As Graphics, rec As RectangleF, colour As Color)
      Dim topCol = ScaleColour(colour, 1.4)
      Dim botCol = ScaleColour(colour, 0.6)
      Dim glareOn = Color.FromArgb(150, Color.White)
      Dim glareOff = Color.FromArgb(100, Color.White)

      Dim botRec As New RectangleF(rec.X, rec.Y, rec.Width, rec.Height * 0.5F)
      Dim fill As New Drawing2D.LinearGradientBrush(rec, topCol, botCol, LinearGradientMode.Vertical)
      Dim glare As New Drawing2D.LinearGradientBrush(botRec, glareOn, glareOff, LinearGradientMode.Vertical)

      fill.WrapMode = WrapMode.TileFlipXY
      glare.WrapMode = WrapMode.TileFlipXY

      ' ScaleColour keeps colour's alpha, so a translucent input gives a translucent outline and
      ' fill.
      Dim penThin As New Pen(ScaleColour(colour, 0.2))

      Dim path1 As New GraphicsPath
      Dim path2 As New GraphicsPath
      ' Arcs are sized by rec.Height, so the ends are semicircles whose diameter equals the bar
      ' height.
      Dim rad = rec.Height
      ' Starting at 90° and sweeping 180° traces the left half-circle from bottom through left to
      ' top; starting at 270° and sweeping 180° traces the right half from top to bottom.
      path1.AddArc(rec.Left, rec.Top, rad, rad, 90, 180)
      path1.AddArc(rec.Right - rad, rec.Top, rad, rad, 270, 180)
      path1.CloseFigure()
      ' Two quarter arcs, left-to-top and top-to-right, closed along the middle line, outline the
      ' top half for the glare.
      path2.AddArc(rec.Left, rec.Top, rad, rad, 180, 90)
      path2.AddArc(rec.Right - rad, rec.Top, rad, rad, 270, 90)
      path2.CloseFigure()
      graphics.FillPath(fill, path1)
      graphics.FillPath(glare, path2)
      graphics.DrawPath(penThin, path1)
      penThin.Dispose()
      fill.Dispose()
      glare.Dispose()
      path1.Dispose()
      path2.Dispose()
    End Sub

    ''' <summary>
    ''' Draws image scaled to fit inside area with its aspect ratio kept, centred, at opacity
    ''' alpha/255.
    ''' </summary>
    Friend Shared Sub RenderCenteredImage(graphics As Graphics, area As RectangleF, alpha As Integer, image As Image)
      If image Is Nothing Then
        ' With no image, a checker background is drawn and the warning resource icon is used in
        ' its place.
        RenderCheckerBackground(graphics, area, alpha)
        image = Res_SignalIcons.Warning_40x40
      End If

      Dim mode = graphics.InterpolationMode
      Try
        graphics.InterpolationMode = InterpolationMode.HighQualityBicubic

        Using iAtt = New ImageAttributes
          Dim cm = New ColorMatrix
          cm.Matrix33 = alpha / 255.0F
          iAtt.SetColorMatrix(cm)

          Dim w = area.Width
          Dim h = area.Height
          Dim x = area.X
          Dim y = area.Y
          Dim iAspect = CSng(image.Width) / CSng(image.Height)
          Dim uWidth = w
          ' Fits the width first and falls back to the height if the image would be too tall. In a
          ' 100 × 50 area, a square image at width 100 would be 100 tall, so it becomes 50 × 50 at
          ' x offset 25.
          Dim uHeight = w / iAspect
          If uHeight > h Then
            uHeight = h
            uWidth = h * iAspect
          End If
          Dim uX = CInt(x + (w - uWidth) / 2.0)
          Dim uY = CInt(y + (h - uHeight) / 2.0)
          graphics.DrawImage(image, New Rectangle(uX, uY, CInt(uWidth), CInt(uHeight)), 0, 0, image.Width, image.Height, GraphicsUnit.Pixel, iAtt)
        End Using
      Finally
        ' Finally puts the caller's interpolation mode back even if drawing throws.
        graphics.InterpolationMode = mode
      End Try
    End Sub

    ''' <summary>
    ''' Centres the measured text on center; a null Graphics, null or empty text, or a fully
    ''' transparent colour draws nothing.
    ''' </summary>
    Public Shared Sub RenderCenteredText(g As Graphics, text As String, font As Font, color As Color, center As PointF)
      If g Is Nothing Then Return
      If text Is Nothing Then Return
      If text.Length = 0 Then Return
      If color.A <= 0 Then Return

      Dim size = g.MeasureString(text, font)
      Dim x = center.X - 0.5F * size.Width
      Dim y = center.Y - 0.5F * size.Height
      Dim brush As New SolidBrush(color)
      g.DrawString(text, font, brush, New PointF(x, y))
      brush.Dispose()
    End Sub

    ''' <summary>
    ''' Draws tag in a bordered box padded by 2 units, placed within frame by alignH and alignV; the
    ''' box is not clipped to frame and can extend past it.
    ''' </summary>
    Public Shared Sub RenderTag(g As Graphics, tag As String, font As Font, backColor As Color, foreColor As Color, frame As RectangleF, alignH As StringAlignment, alignV As StringAlignment)

      Dim textSize = g.MeasureString(tag, font)
      Dim boxBounds = New RectangleF(0, 0, textSize.Width + 2.0F, textSize.Height + 2.0F)

      ' Near aligns the box to frame's left, Center centres it and Far aligns it to the right; the
      ' vertical switch below does the same for top, middle and bottom.
      Select Case alignH
        Case StringAlignment.Near
          boxBounds.Offset(frame.Left, 0)
        Case StringAlignment.Center
          boxBounds.Offset(0.5F * (frame.Left + frame.Right) - 0.5F * boxBounds.Width, 0)
        Case StringAlignment.Far
          boxBounds.Offset(frame.Right - boxBounds.Width, 0)
      End Select

      Select Case alignV
        Case StringAlignment.Near
          boxBounds.Offset(0, frame.Top)
        Case StringAlignment.Center
          boxBounds.Offset(0, 0.5F * (frame.Top + frame.Bottom) - 0.5F * boxBounds.Height)
        Case StringAlignment.Far
          boxBounds.Offset(0, frame.Bottom - boxBounds.Height)
      End Select

      ' The border is snapped to whole pixels, but the text is laid out in the unsnapped bounds.
      Dim box = GH_Convert.ToRectangle(boxBounds)
      Dim penBg = New Pen(foreColor, 1.0F)
      Dim brushBg = New SolidBrush(backColor)
      Dim brushFg = New SolidBrush(foreColor)

      g.FillRectangle(brushBg, box)
      g.DrawRectangle(penBg, box)
      g.DrawString(tag, font, brushFg, boxBounds, GH_TextRenderingConstants.CenterCenter)

      penBg.Dispose()
      brushBg.Dispose()
      brushFg.Dispose()
    End Sub

    Public Shared Sub RenderBalloonTag(g As Graphics, text As String, tip As PointF, container As RectangleF)
      ' Uses the small console font with white background and black text.
      RenderBalloonTag(g, text, GH_FontServer.ConsoleSmallAdjusted, tip, container)
    End Sub
    Public Shared Sub RenderBalloonTag(g As Graphics, text As String, font As Font, tip As PointF, container As RectangleF)
      RenderBalloonTag(g, text, font, Color.White, Color.Black, tip, container)
    End Sub
    ''' <summary>
    ''' Draws a balloon pointing at tip. It goes above the tip when it fits inside container, below
    ''' otherwise, and is shifted sideways to stay inside container.
    ''' </summary>
    Public Shared Sub RenderBalloonTag(g As Graphics, text As String, font As Font, backColor As Color, foreColor As Color, tip As PointF, container As RectangleF)
      ' At zoom 1 the crisp text hint is used; at other zooms the smooth one.
      If g.Transform.Elements(0) = 1.0F Then
        g.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      Else
        g.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
      End If
      Dim size As SizeF = GH_FontServer.MeasureString(text, font)
      ' Adds 3 units of padding on each side and 1 unit above and below the measured text.
      size.Width += 2.0F * 3
      size.Height += 2.0F
      Dim frame As RectangleF
      ' The balloon sits 6 units from the tip and goes below when the tip is closer to container's
      ' top than its height plus 6. With container.Y = 0 and a balloon height of 20, tips with Y
      ' below 26 get the balloon underneath.
      If tip.Y < container.Y + size.Height + 2.0F * 3 Then
        frame = New RectangleF(tip.X - 0.5F * size.Width, tip.Y + 2.0F * 3, size.Width, size.Height)
      Else
        frame = New RectangleF(tip.X - 0.5F * size.Width, tip.Y - (2.0F * 3 + size.Height), size.Width, size.Height)
      End If
      ' The left edge is clamped first and then the right, so a balloon wider than container ends
      ' up right-aligned.
      If frame.X < container.X Then frame.X = container.X
      If frame.Right > container.Right Then frame.X = container.Right - frame.Width
      frame = GH_Convert.ToRectangle(frame)
      ' The background runs from backColor lightened by 40 at the top to backColor darkened by 40
      ' at the bottom.
      Dim brushBg = New LinearGradientBrush(frame, OffsetColour(backColor, 40), OffsetColour(backColor, -40), LinearGradientMode.Vertical)
      brushBg.WrapMode = WrapMode.TileFlipXY
      Dim brushFg = New SolidBrush(foreColor)
      Dim penFg = New Pen(foreColor, 1.0F)
      penFg.LineJoin = LineJoin.Round
      ' The path outline is filled first, the text drawn on it, and the outline stroked last.
      Dim path = BalloonPath(frame, tip)
      g.FillPath(brushBg, path)
      g.DrawString(text, font, brushFg, frame, GH_TextRenderingConstants.CenterCenter)
      g.DrawPath(penFg, path)
      path.Dispose()
      brushBg.Dispose()
      brushFg.Dispose()
      penFg.Dispose()
    End Sub

    ''' <summary>
    ''' Overload that picks above or below through upright and has no container clamp; it pads only
    ''' 1 unit on each side horizontally.
    ''' </summary>
    Public Shared Sub RenderBalloonTag(g As Graphics, text As String, font As Font, backColor As Color, foreColor As Color, tip As PointF, upright As Boolean)
      If g.Transform.Elements(0) = 1.0F Then
        g.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      Else
        g.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
      End If
      Dim size As SizeF = GH_FontServer.MeasureString(text, font)
      size.Width += 2.0F
      size.Height += 2.0F
      Dim frame As RectangleF
      If upright Then
        frame = New RectangleF(tip.X - 0.5F * size.Width, tip.Y - (2.0F * 3 + size.Height), size.Width, size.Height)
      Else
        frame = New RectangleF(tip.X - 0.5F * size.Width, tip.Y + 2.0F * 3, size.Width, size.Height)
      End If
      frame = GH_Convert.ToRectangle(frame)
      Dim brushBg = New LinearGradientBrush(frame, OffsetColour(backColor, 40), OffsetColour(backColor, -40), LinearGradientMode.Vertical)
      brushBg.WrapMode = WrapMode.TileFlipXY
      Dim brushFg = New SolidBrush(foreColor)
      Dim penFg = New Pen(foreColor, 1.0F)
      penFg.LineJoin = LineJoin.Round
      Dim path = BalloonPath(frame, tip)
      g.FillPath(brushBg, path)
      g.DrawString(text, font, brushFg, frame, GH_TextRenderingConstants.CenterCenter)
      g.DrawPath(penFg, path)
      path.Dispose()
      brushBg.Dispose()
      brushFg.Dispose()
      penFg.Dispose()
    End Sub

    ''' <summary>
    ''' Outlines a rectangle with a triangular pointer to tip, its base half-width given by pt. The
    ''' pointer comes from the top edge when tip is above box and from the bottom edge when tip is
    ''' below it.
    ''' </summary>
    Private Shared Function BalloonPath(box As RectangleF, tip As PointF) As GraphicsPath
      Dim pt As Integer = 5
      Dim p0 As PointF
      Dim p1 As PointF
      Dim p2 As PointF
      Dim p3 As PointF
      Dim p4 As PointF
      Dim p5 As PointF
      Dim p6 As PointF
      If tip.Y < box.Y Then
        p0 = New PointF(box.X, box.Y)
        ' The pointer's base points are clamped to the box edge, so a tip near a corner still
        ' attaches to the box.
        p1 = New PointF(Math.Max(tip.X - pt, box.X), box.Y)
        p2 = tip
        p3 = New PointF(Math.Min(tip.X + pt, box.Right), box.Y)
        p4 = New PointF(box.Right, box.Y)
        p5 = New PointF(box.Right, box.Bottom)
        p6 = New PointF(box.X, box.Bottom)
      End If
      If tip.Y > box.Bottom Then
        ' The below case starts at the bottom-right corner and walks the bottom edge toward the
        ' left, going round the box in the same rotational direction as the above case.
        p0 = New PointF(box.Right, box.Bottom)
        p1 = New PointF(Math.Min(tip.X + pt, box.Right), box.Bottom)
        p2 = tip
        p3 = New PointF(Math.Max(tip.X - pt, box.X), box.Bottom)
        p4 = New PointF(box.X, box.Bottom)
        p5 = New PointF(box.X, box.Y)
        p6 = New PointF(box.Right, box.Y)
      End If

      Dim path As New GraphicsPath
      ' Consecutive identical points are skipped to avoid zero-length segments; for example, p0
      ' equals p1 when the pointer base is clamped to the corner.
      If p0 <> p1 Then path.AddLine(p0, p1)
      If p1 <> p2 Then path.AddLine(p1, p2)
      If p2 <> p3 Then path.AddLine(p2, p3)
      If p3 <> p4 Then path.AddLine(p3, p4)
      If p4 <> p5 Then path.AddLine(p4, p5)
      If p5 <> p6 Then path.AddLine(p5, p6)
      If p6 <> p0 Then path.AddLine(p6, p0)
      path.CloseAllFigures()

      ' A path with fewer than two points is returned as Nothing.
      If path.PointCount < 2 Then
        path = Nothing
      End If
      Return path

    End Function

    ''' <summary>
    ''' Finds an end point on box for an arc coming from pt. The point's vertical distance outside
    ''' the box shifts it right by the same amount before clamping: box (0, 0, 100, 50) and pt (20,
    ''' -30) give distance 30, so (50, -30) clamps to (50, 0).
    ''' </summary>
    Public Shared Function BoxClosestArcPoint(pt As PointF, box As RectangleF) As PointF
      Dim dist = Math.Max(box.Y - pt.Y, pt.Y - box.Bottom)
      dist = Math.Max(dist, 0.0F)
      Return BoxClosestPoint(New PointF(pt.X + dist, pt.Y), box)
    End Function

    ''' <summary>
    ''' Clamps pt into box on each axis separately.
    ''' </summary>
    Public Shared Function BoxClosestPoint(pt As PointF, box As RectangleF) As PointF
      ' RectangleF.Contains excludes the right and bottom edges, but the clamping below returns
      ' the same point there.
      If box.Contains(pt) Then Return pt
      Dim x As Single
      If pt.X < box.X Then
        x = box.X
      ElseIf pt.X > box.Right Then
        x = box.Right
      Else
        x = pt.X
      End If
      Dim y As Single
      If pt.Y < box.Y Then
        y = box.Y
      ElseIf pt.Y > box.Bottom Then
        y = box.Bottom
      Else
        y = pt.Y
      End If
      Return New PointF(x, y)
    End Function
    Public Shared Function BoxClosestPoint(pt As Drawing.Point, box As Rectangle) As Drawing.Point
      If box.Contains(pt) Then Return pt
      Dim x As Integer
      If pt.X < box.X Then
        x = box.X
      ElseIf pt.X > box.Right Then
        x = box.Right
      Else
        x = pt.X
      End If
      Dim y As Integer
      If pt.Y < box.Y Then
        y = box.Y
      ElseIf pt.Y > box.Bottom Then
        y = box.Bottom
      Else
        y = pt.Y
      End If
      Return New Drawing.Point(x, y)
    End Function
    ''' <summary>
    ''' Returns the box corner diagonally opposite the side of the centre that pt lies on.
    ''' </summary>
    Public Shared Function BoxFurthestPoint(pt As PointF, box As RectangleF) As PointF
      Dim x = box.X + box.Width / 2.0F
      Dim y = box.Y + box.Height / 2.0F
      ' A point exactly level with the centre counts as left or above, so it gets the right or
      ' bottom edge.
      If pt.X > x Then x = box.Left Else x = box.Right
      If pt.Y > y Then y = box.Top Else y = box.Bottom
      Return New PointF(x, y)
    End Function
    Public Shared Function BoxFurthestPoint(pt As Drawing.Point, box As Rectangle) As Drawing.Point
      ' Integer division rounds the centre down; width 5 gives an offset of 2.
      Dim x = box.X + (box.Width \ 2)
      Dim y = box.Y + (box.Height \ 2)
      If pt.X > x Then x = box.Left Else x = box.Right
      If pt.Y > y Then y = box.Top Else y = box.Bottom
      Return New Drawing.Point(x, y)
    End Function
    ''' <summary>
    ''' Returns a closed polygon from pt around the far side of box, covering the box and the wedge
    ''' between pt and the box; a pt inside box gives Nothing.
    ''' </summary>
    Public Shared Function BoxViewCone(pt As PointF, box As RectangleF) As GraphicsPath
      If box.Contains(pt) Then Return Nothing
      Dim bl As New PointF(box.Left, box.Top)
      Dim br As New PointF(box.Right, box.Top)
      Dim tr As New PointF(box.Right, box.Bottom)
      Dim tl As New PointF(box.Left, box.Bottom)

      Dim ls As New List(Of PointF)(5)
      ls.Add(pt)
      ' The plane around box is split into eight regions. From a corner region, three corners are
      ' added and the nearest corner, which lies inside the cone, is skipped; from above-left, the
      ' path goes pt, (Right, Top), (Right, Bottom), (Left, Bottom).
      If pt.Y < box.Top AndAlso pt.X < box.Left Then
        ls.Add(br)
        ls.Add(tr)
        ls.Add(tl)
      ElseIf pt.Y < box.Top AndAlso pt.X >= box.Left AndAlso pt.X <= box.Right Then
        ' From directly above, all four corners are added, going pt, (Right, Top), (Right,
        ' Bottom), (Left, Bottom), (Left, Top).
        ls.Add(br)
        ls.Add(tr)
        ls.Add(tl)
        ls.Add(bl)
      ElseIf pt.Y < box.Top AndAlso pt.X > box.Right Then
        ls.Add(tr)
        ls.Add(tl)
        ls.Add(bl)
      ElseIf pt.Y >= box.Top AndAlso pt.Y <= box.Bottom AndAlso pt.X > box.Right Then
        ls.Add(tr)
        ls.Add(tl)
        ls.Add(bl)
        ls.Add(br)
      ElseIf pt.Y > box.Bottom AndAlso pt.X > box.Right Then
        ls.Add(tl)
        ls.Add(bl)
        ls.Add(br)
      ElseIf pt.Y > box.Bottom AndAlso pt.X >= box.Left AndAlso pt.X <= box.Right Then
        ls.Add(tl)
        ls.Add(bl)
        ls.Add(br)
        ls.Add(tr)
      ElseIf pt.Y > box.Bottom AndAlso pt.X < box.Left Then
        ls.Add(bl)
        ls.Add(br)
        ls.Add(tr)
      ElseIf pt.Y >= box.Top AndAlso pt.Y <= box.Bottom AndAlso pt.X < box.Left Then
        ls.Add(bl)
        ls.Add(br)
        ls.Add(tr)
        ls.Add(tl)
      End If

      ' AddLines joins the points in list order, and CloseAllFigures runs the last corner back to
      ' pt.
      Dim path As New GraphicsPath
      path.AddLines(ls.ToArray)
      path.CloseAllFigures()

      Return path

    End Function
    ''' <summary>
    ''' Widens the PointF and SizeF values to Double for the core overload.
    ''' </summary>
    Public Shared Function SolveArc(p0 As PointF, p1 As PointF, dir As SizeF, ByRef box As RectangleF, ByRef angle As Single, ByRef sweep As Single) As Boolean
      Return SolveArc(CDbl(p0.X), CDbl(p0.Y), CDbl(p1.X), CDbl(p1.Y), CDbl(dir.Width), CDbl(dir.Height), box, angle, sweep)
    End Function
    Public Shared Function SolveArc(p0 As Point3d, p1 As Point3d, dir As Vector3d, ByRef box As RectangleF, ByRef angle As Single, ByRef sweep As Single) As Boolean
      Return SolveArc(p0.X, p0.Y, p1.X, p1.Y, dir.X, dir.Y, box, angle, sweep)
    End Function
    ''' <summary>
    ''' Finds the GDI+ AddArc parameters for the circular arc that starts at p0 with tangent (dx,
    ''' dy) and ends at p1. It returns False when Rhino cannot build a valid arc or the sweep is
    ''' below 0.25 degrees.
    ''' </summary>
    Public Shared Function SolveArc(p0X As Double, p0Y As Double, p1X As Double, p1Y As Double, dx As Double, dy As Double, ByRef box As RectangleF, ByRef angle As Single, ByRef sweep As Single) As Boolean
      Dim arc = New Arc(New Point3d(p0X, p0Y, 0), New Vector3d(dx, dy, 0), New Point3d(p1X, p1Y, 0))
      If Not arc.IsValid Then Return False

      Dim centre = arc.Center
      Dim radius = arc.Radius
      ' AddArc expects the bounding square of the full circle.
      box = RectangleF.FromLTRB(CSng(centre.X - radius), CSng(centre.Y - radius), CSng(centre.X + radius), CSng(centre.Y + radius))

      ' The start angle is p0's direction from the centre in degrees; with y pointing down, Atan2
      ' measures clockwise on screen, which matches the GDI+ angle convention.
      Dim theta As Double = Math.Atan2(p0Y - centre.Y, p0X - centre.X)
      angle = CSng(180.0 * theta / Math.PI)
      sweep = CSng(arc.AngleDegrees)
      If sweep < 0.25 Then Return False

      ' AngleDegrees carries no direction, so the sign comes from the arc plane's normal: a normal
      ' pointing along -Z makes the sweep negative.
      If arc.Plane.ZAxis.Z < 0 Then sweep = -sweep
      Return True

    End Function
    ''' <summary>
    ''' Appends the solved arc, or a straight segment from p0 to p1 when SolveArc fails, so the path
    ''' always reaches p1.
    ''' </summary>
    Public Shared Sub AppendArc(p0 As PointF, p1 As PointF, dir As SizeF, path As GraphicsPath)
      Dim box As RectangleF
      Dim ang As Single
      Dim swp As Single
      If Not SolveArc(p0, p1, dir, box, ang, swp) Then
        path.AddLine(p0, p1)
      Else
        path.AddArc(box, ang, swp)
      End If
    End Sub
    ''' <summary>
    ''' Point3d overload; the fallback line drops Z and narrows the coordinates to Single.
    ''' </summary>
    Public Shared Sub AppendArc(p0 As Point3d, p1 As Point3d, dir As Vector3d, path As GraphicsPath)
      Dim box As RectangleF
      Dim ang As Single
      Dim swp As Single
      If Not SolveArc(p0, p1, dir, box, ang, swp) Then
        path.AddLine(New PointF(Convert.ToSingle(p0.X), Convert.ToSingle(p0.Y)), New PointF(Convert.ToSingle(p1.X), Convert.ToSingle(p1.Y)))
      Else
        path.AddArc(box, ang, swp)
      End If
    End Sub
  End Class
End Namespace
