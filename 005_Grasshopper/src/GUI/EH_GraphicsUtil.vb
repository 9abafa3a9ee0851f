Imports System.Drawing.Drawing2D
Imports System.Drawing
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
  ''' <summary>
  ''' A utility class designed to extend System.Drawing just a little
  ''' </summary>
  Public NotInheritable Class EH_GraphicsUtil
#Region "Colour"
    ''' <summary>
    ''' The null or identity matrix
    ''' </summary>
    Shared null_matrix As New Matrix()
    ''' <summary>
    ''' Private constructor: the class holds only Shared members and is never instantiated.
    ''' </summary>
    Private Sub New()

    End Sub
#End Region

#Region "Drawing"


    ''' <summary>
    ''' Linearly interpolates an integer from a0 at t0 to a1 at t1 and clamps the interpolated
    ''' result to 0..255. A t at or beyond either end returns a0 or a1 as given, without clamping.
    ''' Example: t0 = 0, t1 = 10, a0 = 0, a1 = 200 and t = 2.5 give 50.
    ''' </summary>
    Shared Function BlendByte(t0 As Double, t1 As Double, a0 As Integer, a1 As Integer, t As Double) As Integer
      ' The ends are swapped together with their values, so each value stays paired with its end
      ' and the checks below can assume t0 <= t1.
      If t0 > t1 Then
        Dim d As Double = t0
        t0 = t1 : t1 = d
        Dim a As Integer = a0
        a0 = a1 : a1 = a
      End If
      If t <= t0 Then Return a0
      If t >= t1 Then Return a1
      ' With equal ends, one of the two checks above has already returned unless t is NaN. This
      ' line keeps the division below from running with a zero span.
      If t0 = t1 Then Return System.Convert.ToInt32(0.5 * (a0 + a1))

      t = (t - t0) / (t1 - t0)
      ' Convert.ToInt32 rounds halves to the nearest even integer, here and throughout the class.
      Dim r As Integer = System.Convert.ToInt32(a0 + t * (a1 - a0))
      If r < 0 Then r = 0
      If r > 255 Then r = 255
      Return r
    End Function

#End Region

#Region "Colour"
    ''' <summary>
    ''' Clamps a channel in place to 0..255, the range Color.FromArgb accepts without throwing.
    ''' </summary>
    Overloads Shared Sub Colour_Limit_Channel(ByRef channel As Integer)
      If channel < 0 Then channel = 0
      If channel > 255 Then channel = 255
    End Sub
    Overloads Shared Sub Colour_Limit_Channels(ByRef R As Integer, ByRef G As Integer, ByRef B As Integer)
      Colour_Limit_Channel(R)
      Colour_Limit_Channel(G)
      Colour_Limit_Channel(B)
    End Sub
    Overloads Shared Function Colour_FromARGB(ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As Color
      Colour_Limit_Channels(R, G, B)
      Return Color.FromArgb(R, G, B)
    End Function
    Overloads Shared Function Colour_FromARGB(ByVal A As Integer, ByVal R As Integer, ByVal G As Integer, ByVal B As Integer) As Color
      Colour_Limit_Channels(R, G, B)
      Colour_Limit_Channel(A)
      Return Color.FromArgb(A, R, G, B)
    End Function
    ''' <summary>
    ''' Channels are fractions in 0..1. Example: 0.5 * 255 = 127.5, which rounds to the even value
    ''' 128. Out-of-range input is clamped, and alpha is always 255.
    ''' </summary>
    Overloads Shared Function Colour_FromARGB(ByVal R As Double, ByVal G As Double, ByVal B As Double) As Color
      Dim ir As Integer = System.Convert.ToInt32(R * 255)
      Dim ig As Integer = System.Convert.ToInt32(G * 255)
      Dim ib As Integer = System.Convert.ToInt32(B * 255)
      Colour_Limit_Channels(ir, ig, ib)
      Return Color.FromArgb(ir, ig, ib)
    End Function

    ''' <summary>
    ''' Alpha is kept. 255 minus a byte stays in range, so no clamping is needed.
    ''' </summary>
    Shared Function Colour_Inverted(ByVal col As Color) As Color
      Return Color.FromArgb(col.A, 255 - col.R, 255 - col.G, 255 - col.B)
    End Function
    ''' <summary>
    ''' GetBrightness returns HSL lightness in 0..1. Dark colours are lightened by Contrast and
    ''' light ones darkened. Near the limits the clamp can shrink the actual difference.
    ''' </summary>
    Shared Function Colour_AutoForeground(ByVal col As Color, Optional ByVal Contrast As Integer = 30) As Color
      If col.GetBrightness() < 0.5F Then
        Return Colour_Offset(col, Contrast)
      Else
        Return Colour_Offset(col, -Contrast)
      End If
    End Function

    ''' <summary>
    ''' Shifts all three colour channels by the same amount, then clamps. Alpha is unchanged.
    ''' </summary>
    Overloads Shared Function Colour_Offset(ByVal col As Color, ByVal shift As Integer) As Color
      Dim ir As Integer = System.Convert.ToInt32(col.R) + shift
      Dim ig As Integer = System.Convert.ToInt32(col.G) + shift
      Dim ib As Integer = System.Convert.ToInt32(col.B) + shift
      Colour_Limit_Channels(ir, ig, ib)
      Return Color.FromArgb(col.A, ir, ig, ib)
    End Function
    Overloads Shared Function Colour_Offset(ByVal col As Color, ByVal red_shift As Integer, ByVal green_shift As Integer, ByVal blue_shift As Integer) As Color
      Dim ir As Integer = System.Convert.ToInt32(col.R) + red_shift
      Dim ig As Integer = System.Convert.ToInt32(col.G) + green_shift
      Dim ib As Integer = System.Convert.ToInt32(col.B) + blue_shift
      Colour_Limit_Channels(ir, ig, ib)
      Return Color.FromArgb(col.A, ir, ig, ib)
    End Function
    ''' <summary>
    ''' Multiplies the colour channels but not alpha, then clamps. Example: (200, 100, 50) scaled by
    ''' 1.5 gives (255, 150, 75). A negative factor gives black.
    ''' </summary>
    Shared Function Colour_Scale(ByVal col As Color, ByVal factor As Double) As Color
      Dim ir As Integer = System.Convert.ToInt32(col.R * factor)
      Dim ig As Integer = System.Convert.ToInt32(col.G * factor)
      Dim ib As Integer = System.Convert.ToInt32(col.B * factor)
      Colour_Limit_Channels(ir, ig, ib)
      Return Color.FromArgb(col.A, ir, ig, ib)
    End Function
    ''' <summary>
    ''' Paints top over bottom, using top's alpha as the weight. Alpha is top's alpha plus bottom's
    ''' alpha scaled by 1 - weight. CInt widens the bytes so negative differences survive. Example: opaque white under
    ''' black with alpha 128 gives a weight of 128/255, red 255 - 128 = 127 and alpha 255.
    ''' </summary>
    Shared Function Colour_Blend(ByVal bottom As Color, ByVal top As Color) As Color
      Dim wt As Double = top.A / 255.0
      Dim ia As Integer = System.Convert.ToInt32(top.A + bottom.A * (1.0 - wt))
      Dim ir As Integer = System.Convert.ToInt32(bottom.R + wt * (CInt(top.R) - CInt(bottom.R)))
      Dim ig As Integer = System.Convert.ToInt32(bottom.G + wt * (CInt(top.G) - CInt(bottom.G)))
      Dim ib As Integer = System.Convert.ToInt32(bottom.B + wt * (CInt(top.B) - CInt(bottom.B)))
      Return Colour_FromARGB(ia, ir, ig, ib)
    End Function
    ''' <summary>
    ''' A factor of 0 returns bottom and 1 returns top. Factors outside 0..1 extrapolate, and
    ''' Colour_FromARGB clamps the result.
    ''' </summary>
    Shared Function Colour_Blend(ByVal bottom As Color, ByVal top As Color, ByVal factor As Double) As Color
      Dim ia As Integer = System.Convert.ToInt32(bottom.A + factor * (CInt(top.A) - CInt(bottom.A)))
      Dim ir As Integer = System.Convert.ToInt32(bottom.R + factor * (CInt(top.R) - CInt(bottom.R)))
      Dim ig As Integer = System.Convert.ToInt32(bottom.G + factor * (CInt(top.G) - CInt(bottom.G)))
      Dim ib As Integer = System.Convert.ToInt32(bottom.B + factor * (CInt(top.B) - CInt(bottom.B)))
      Return Colour_FromARGB(ia, ir, ig, ib)
    End Function

#End Region

#Region "Etching"
    ''' <summary>
    ''' Etches a horizontal line into a graphics object.
    ''' </summary>
    ''' <param name="G">Graphics to draw on.</param>
    ''' <param name="x0">One end of the extended line.</param>
    ''' <param name="x1">The other end of the extended line.</param>
    ''' <param name="y">The location of the line.</param>
    ''' <param name="alpha">A transparency factor.</param>
    Overloads Shared Sub Horizontal_Etch(ByVal G As Graphics, ByVal x0 As Single, ByVal x1 As Single, ByVal y As Single, Optional ByVal alpha As Integer = 50)
      ' Coordinates are rounded to whole pixels before drawing.
      Horizontal_Etch(G, Convert.ToInt32(x0), Convert.ToInt32(x1), Convert.ToInt32(y), alpha)
    End Sub
    ''' <summary>
    ''' Etches a horizontal line into a graphics object.
    ''' </summary>
    ''' <param name="G">Graphics to draw on.</param>
    ''' <param name="x0">One end of the extended line.</param>
    ''' <param name="x1">The other end of the extended line.</param>
    ''' <param name="y">The location of the line.</param>
    ''' <param name="alpha">A transparency factor.</param>
    Overloads Shared Sub Horizontal_Etch(ByVal G As Graphics, ByVal x0 As Integer, ByVal x1 As Integer, ByVal y As Integer, Optional ByVal alpha As Integer = 50)
      ' The dark line sits one pixel above the light one, so the pair reads as a groove. Dark
      ' alpha is 65% of alpha: 50 gives 32.5, which rounds to 32. alpha must lie in 0..255 or
      ' Color.FromArgb throws.
      Dim P_Dark As New Pen(Color.FromArgb(System.Convert.ToInt32(0.65F * alpha), Color.Black))
      Dim P_Light As New Pen(Color.FromArgb(alpha, Color.White))
      G.DrawLine(P_Dark, x0, y - 1, x1, y - 1)
      G.DrawLine(P_Light, x0, y, x1, y)
      P_Dark.Dispose()
      P_Light.Dispose()
    End Sub

    ''' <summary>
    ''' Etches a vertical line into a graphics object.
    ''' </summary>
    ''' <param name="G">Graphics to draw on.</param>
    ''' <param name="x">The location of the line.</param>
    ''' <param name="y0">One end of the extended line.</param>
    ''' <param name="y1">The other end of the extended line.</param>
    ''' <param name="alpha">A transparency factor.</param>
    Overloads Shared Sub Vertical_Etch(ByVal G As Graphics, ByVal x As Single, ByVal y0 As Single, ByVal y1 As Single, Optional ByVal alpha As Integer = 50)
      Vertical_Etch(G, Convert.ToInt32(x), Convert.ToInt32(y0), Convert.ToInt32(y1), alpha)
    End Sub
    ''' <summary>
    ''' Etches a vertical line into a graphics object.
    ''' </summary>
    ''' <param name="G">Graphics to draw on.</param>
    ''' <param name="x">The location of the line.</param>
    ''' <param name="y0">One end of the extended line.</param>
    ''' <param name="y1">The other end of the extended line.</param>
    ''' <param name="alpha">A transparency factor.</param>
    Overloads Shared Sub Vertical_Etch(ByVal G As Graphics, ByVal x As Integer, ByVal y0 As Integer, ByVal y1 As Integer, Optional ByVal alpha As Integer = 50)
      Dim P_Dark As New Pen(Color.FromArgb(System.Convert.ToInt32(0.65F * alpha), Color.Black))
      Dim P_Light As New Pen(Color.FromArgb(alpha, Color.White))
      ' Same pairing turned sideways: the dark line is one pixel left of the light one.
      G.DrawLine(P_Dark, x - 1, y0, x - 1, y1)
      G.DrawLine(P_Light, x, y0, x, y1)
      P_Dark.Dispose()
      P_Light.Dispose()
    End Sub

#End Region

#Region "Shadowing"
    ''' <summary>
    ''' Paints a horizontal shadow on a graphics object.
    ''' </summary>
    ''' <param name="G">The graphics instance to draw on.</param>
    ''' <param name="x0">One end of the extended line.</param>
    ''' <param name="x1">The other end of the extended line.</param>
    ''' <param name="y">The location of the line.</param>
    ''' <param name="Size">The size of the shadow.</param>
    ''' <param name="Below">If True, the shadow is drawn below the line, otherwise it is drawn above.</param>
    ''' <param name="Darkness">The maximum opacity of the shadow.</param>
    Overloads Shared Sub Horizontal_Shadow(ByVal G As Graphics, ByVal x0 As Single, ByVal x1 As Single, ByVal y As Single, Optional ByVal Size As Single = 10, Optional ByVal Below As Boolean = True, Optional ByVal Darkness As Integer = 50)
      Horizontal_Shadow(G, Convert.ToInt32(x0), Convert.ToInt32(x1), Convert.ToInt32(y), Convert.ToInt32(Size), Below, Darkness)
    End Sub
    ''' <summary>
    ''' Paints a horizontal shadow on a graphics object.
    ''' </summary>
    ''' <param name="G">The graphics instance to draw on.</param>
    ''' <param name="x0">One end of the extended line.</param>
    ''' <param name="x1">The other end of the extended line.</param>
    ''' <param name="y">The location of the line.</param>
    ''' <param name="Size">The size of the shadow.</param>
    ''' <param name="Below">If True, the shadow is drawn below the line, otherwise it is drawn above.</param>
    ''' <param name="Darkness">The maximum opacity of the shadow.</param>
    Overloads Shared Sub Horizontal_Shadow(ByVal G As Graphics, ByVal x0 As Integer, ByVal x1 As Integer, ByVal y As Integer, Optional ByVal Size As Integer = 10, Optional ByVal Below As Boolean = True, Optional ByVal Darkness As Integer = 50)
      ' BB is a band 2 * Size tall, centred on y. A zero Size or x0 = x1 gives a zero-sized
      ' rectangle, which the LinearGradientBrush constructor rejects with an exception.
      Dim BB As New Rectangle(System.Math.Min(x0, x1), y - Size, System.Math.Abs(x1 - x0), 2 * Size)
      Dim RR As Rectangle = BB
      ' RR starts as the upper half of BB, and moving it down by Size selects the lower half.
      ' Example: y = 100 and Size = 10 give BB from 90 to 110, and RR from 100 to 110 when Below.
      RR.Height = Size : If Below Then RR.Y += Size

      Dim LG As New LinearGradientBrush(BB, Color.FromArgb(0, Color.Black), Color.FromArgb(Darkness, Color.Black), LinearGradientMode.Vertical)
      LG.WrapMode = WrapMode.TileFlipXY
      ' SetSigmaBellShape(0.5) puts the darkest point of the gradient in the middle of BB and
      ' fades it to transparent at both edges. The darkest row is therefore at y, and only the
      ' half chosen by RR is painted.
      LG.SetSigmaBellShape(0.5)
      G.FillRectangle(LG, RR)
      LG.Dispose()
    End Sub
    ''' <summary>
    ''' Paints a vertical shadow on a graphics object.
    ''' </summary>
    ''' <param name="G">The graphics instance to draw on.</param>
    ''' <param name="x">The location of the line.</param>
    ''' <param name="y0">One end of the extended line.</param>
    ''' <param name="y1">The other end of the extended line.</param>
    ''' <param name="Size">The size of the shadow.</param>
    ''' <param name="Right">If True, the shadow is drawn to the right of the line. Otherwise it is drawn to the left.</param>
    ''' <param name="Darkness">The maximum opacity of the shadow.</param>
    Overloads Shared Sub Vertical_Shadow(ByVal G As Graphics, ByVal x As Single, ByVal y0 As Single, ByVal y1 As Single, Optional ByVal Size As Single = 10, Optional ByVal Right As Boolean = True, Optional ByVal Darkness As Integer = 50)
      Vertical_Shadow(G, Convert.ToInt32(x), Convert.ToInt32(y0), Convert.ToInt32(y1), Convert.ToInt32(Size), Right, Darkness)
    End Sub
    ''' <summary>
    ''' Paints a vertical shadow on a graphics object.
    ''' </summary>
    ''' <param name="G">The graphics instance to draw on.</param>
    ''' <param name="x">The location of the line.</param>
    ''' <param name="y0">One end of the extended line.</param>
    ''' <param name="y1">The other end of the extended line.</param>
    ''' <param name="Size">The size of the shadow.</param>
    ''' <param name="Right">If True, the shadow is drawn to the right of the line. Otherwise it is drawn to the left.</param>
    ''' <param name="Darkness">The maximum opacity of the shadow.</param>
    Overloads Shared Sub Vertical_Shadow(ByVal G As Graphics, ByVal x As Integer, ByVal y0 As Integer, ByVal y1 As Integer, Optional ByVal Size As Integer = 10, Optional ByVal Right As Boolean = True, Optional ByVal Darkness As Integer = 50)
      ' Same band as in Horizontal_Shadow, turned sideways: BB is 2 * Size wide and centred on x.
      ' A zero Size or y0 = y1 makes the brush constructor throw.
      Dim BB As New Rectangle(x - Size, System.Math.Min(y0, y1), 2 * Size, System.Math.Abs(y1 - y0))
      Dim RR As Rectangle = BB
      ' RR starts as the left half of BB, and moving it right by Size selects the right half.
      RR.Width = Size : If Right Then RR.X += Size

      Dim LG As New LinearGradientBrush(BB, Color.FromArgb(0, Color.Black), Color.FromArgb(Darkness, Color.Black), LinearGradientMode.Horizontal)
      LG.WrapMode = WrapMode.TileFlipXY
      LG.SetSigmaBellShape(0.5)
      G.FillRectangle(LG, RR)
      LG.Dispose()
    End Sub

    ''' <summary>
    ''' Paints a rectangle shadow.
    ''' </summary>
    ''' <param name="G">The graphics instance to draw on.</param>
    ''' <param name="rec">The rectangle to shadow.</param>
    ''' <param name="size">The size of the shadow.</param>
    ''' <param name="darkness">The maximum opacity of the shadow.</param>
    Shared Sub RectangleShadow(ByVal G As Graphics, ByVal rec As Rectangle, Optional ByVal size As Integer = 10, Optional ByVal darkness As Integer = 50)
      ' Every shadow points inward, so this darkens the inside of rec along its edges. Where two
      ' edges meet the shadows overlap, and the corners come out darker.
      Horizontal_Shadow(G, rec.Left, rec.Right, rec.Top, size, True, darkness)
      Horizontal_Shadow(G, rec.Left, rec.Right, rec.Bottom, size, False, darkness)
      Vertical_Shadow(G, rec.Left, rec.Top, rec.Bottom, size, True, darkness)
      Vertical_Shadow(G, rec.Right, rec.Top, rec.Bottom, size, False, darkness)
    End Sub

#End Region

#Region "Text"

    ''' <summary>
    ''' Gets a GraphicsPath instance containing a stretched and mapped version of text.
    ''' This code is somewhat inefficient since its a bit costly to create font families and analyze text.
    ''' </summary>
    ''' <param name="text">The text to map into the shape.</param>
    ''' <param name="font">The font to use for the watermark. Make sure this font is small and of good resolution.</param>
    ''' <param name="box">The shape to map onto.</param>
    Shared Function MorphText(ByVal text As String, ByVal font As Font, ByVal box As RectangleF) As GraphicsPath
      Dim s As New StringFormat()
      Dim p As New GraphicsPath()
      p.AddString(text, font.FontFamily, font.Style, font.Size, New PointF(0.0F, 0.0F), s)
      s.Dispose()
      ' The shared identity matrix leaves the outline in place while curves are flattened into
      ' line segments with a 0.1 tolerance. It must never be modified, since every call uses it.
      p.Flatten(null_matrix, 0.1F)

      Dim M As Matrix
      Dim D As RectangleF = p.GetBounds()

      Dim points As New List(Of PointF)()
      points.Add(New PointF(box.X, box.Y))
      points.Add(New PointF(box.Right, box.Y))
      points.Add(New PointF(box.X, box.Bottom))

      ' This Matrix constructor maps rectangle D onto the parallelogram given by its upper-left,
      ' upper-right and lower-left corners. The text bounds are therefore stretched separately in
      ' width and height to fill box.
      M = New Matrix(D, points.ToArray())
      p.Transform(M)
      M.Dispose()
      Return p
    End Function
#End Region

#Region "Textual Tag"
    ''' <summary>
    ''' Paints a nice text tag using the specified alignment settings.
    ''' </summary>
    ''' <param name="G">Graphics to draw on.</param>
    ''' <param name="tag">Text to draw.</param>
    ''' <param name="font">Font to use.</param>
    ''' <param name="back_color">Back colour.</param>
    ''' <param name="fore_color">Fore colour.</param>
    ''' <param name="frame">Frame that will be filled in.</param>
    ''' <param name="align_h">Horizontal alignment.</param>
    ''' <param name="align_v">Vertical alignment.</param>
    Shared Sub RenderTag(ByVal G As Graphics, ByVal tag As String, ByVal font As Font, ByVal back_color As Color, ByVal fore_color As Color, ByVal frame As RectangleF, ByVal align_h As StringAlignment, ByVal align_v As StringAlignment)
      Dim tsize As SizeF = G.MeasureString(tag, font)
      ' Two extra units of width and height leave a one-unit margin between the text and the
      ' border.
      Dim tagrec As New RectangleF(0.0F, 0.0F, tsize.Width + 2, tsize.Height + 2)

      Select Case align_h
        Case StringAlignment.Near
          tagrec.Offset(frame.Left, 0.0F)
        Case StringAlignment.Center
          ' Frame centre minus half the tag width. Example: a frame from 100 to 200 and a tag 40
          ' wide give a left edge of 130. A tag wider than the frame overhangs it.
          tagrec.Offset(0.5F * (frame.Left + frame.Right) - 0.5F * tagrec.Width, 0.0F)
        Case StringAlignment.Far
          tagrec.Offset(frame.Right - tagrec.Width, 0.0F)
      End Select

      Select Case align_v
        Case StringAlignment.Near
          tagrec.Offset(0.0F, frame.Top)
        Case StringAlignment.Center
          tagrec.Offset(0.0F, 0.5F * (frame.Top + frame.Bottom) - 0.5F * tagrec.Height)
        Case StringAlignment.Far
          tagrec.Offset(0.0F, frame.Bottom - tagrec.Height)
      End Select

      Dim tagrec_i As Rectangle = EH_Convert.ToRectangle(tagrec)
      Dim P As Pen = New Pen(fore_color, 1)
      Dim B_Back As SolidBrush = New SolidBrush(back_color)
      Dim B_Font As SolidBrush = New SolidBrush(fore_color)

      Dim s As StringFormat = New StringFormat()
      s.Alignment = StringAlignment.Center
      s.LineAlignment = StringAlignment.Center
      ' NoWrap and NoClip keep the text on one line and let it draw past tagrec rather than be
      ' cut.
      s.FormatFlags = StringFormatFlags.NoWrap Or StringFormatFlags.NoClip

      ' Fill and border use the integer rectangle, while the text is centred in the float one.
      G.FillRectangle(B_Back, tagrec_i)
      G.DrawRectangle(P, tagrec_i)
      G.DrawString(tag, font, B_Font, tagrec, s)

      P.Dispose()
      B_Back.Dispose()
      B_Font.Dispose()
      s.Dispose()
    End Sub
#End Region

#Region "Icons"
    ''' <summary>
    ''' Renders an icon in scale invariant mode, i.e. always same size, centred around location.
    ''' </summary>
    ''' <param name="G">The graphics object to draw onto.</param>
    ''' <param name="icon">The icon to draw.</param>
    ''' <param name="cx">Centre of the icon.</param>
    ''' <param name="cy">Centre of the icon.</param>
    Shared Sub RenderUnscaledIcon(ByVal G As Graphics, ByVal icon As Image, ByVal cx As Integer, ByVal cy As Integer)
      Dim old_mode As Drawing2D.InterpolationMode
      Dim w As Single
      Dim H As Single
      Dim x As Single
      Dim y As Single
      Dim s As Single

      old_mode = G.InterpolationMode
      ' Nearest-neighbour sampling keeps icon pixels sharp. The caller's mode is restored
      ' afterwards.
      G.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
      w = icon.Width
      H = icon.Height
      ' Elements(0) is the horizontal scale of the world transform, and dividing by it keeps the
      ' icon at its pixel size on screen. Example: at zoom 2, a 24-pixel icon is drawn 12 units
      ' wide, which shows as 24 pixels. The height uses the same factor.
      Using xform As Matrix = G.Transform
        s = 1.0F / xform.Elements(0)
      End Using
      w *= s
      H *= s
      x = cx - 0.5F * w
      y = cy - 0.5F * H
      G.DrawImage(icon, x, y, w, H)
      G.InterpolationMode = old_mode
    End Sub
#End Region

#Region "Corner Arcs and Geometry"
    ''' <summary>
    ''' Finds the closest point on the arc part of the box.
    ''' </summary>
    ''' <param name="pt">Reference point.</param>
    ''' <param name="box">Rounded rectangle to evaluate.</param>
    ''' <returns>The closest point on the box that is not a corner point. The returned point will be located on the arc section of the rectangle.</returns>
    Shared Function BoxClosestArcPoint(ByVal pt As PointF, ByVal box As RectangleF) As PointF
      ' dr is how far pt lies above or below the box, and zero inside its vertical span. Shifting
      ' pt right by dr before clamping moves the result along the top or bottom edge. Example: box
      ' 0..10 by 0..10 and pt (4, -3) give dr = 3 and the result (7, 0).
      Dim dr = Math.Max(box.Y - pt.Y, pt.Y - box.Bottom)
      dr = Math.Max(dr, 0)
      Dim ept = New PointF(pt.X + dr, pt.Y)
      Return BoxClosestPoint(ept, box)
    End Function
    ''' <summary>
    ''' Find point on rectangle boundary closest to point in.
    ''' </summary>
    ''' <param name="pt">Reference point.</param>
    ''' <param name="box">Rectangle to evaluate.</param>
    ''' <returns>The closest point on the box.</returns>
    Shared Function BoxClosestPoint(ByVal pt As PointF, ByVal box As RectangleF) As PointF
      ' A point inside the box is returned unchanged, not projected onto the boundary. Otherwise
      ' each axis is clamped to the box on its own.
      If box.Contains(pt) Then Return pt
      Dim cx As Single
      Dim cy As Single
      If pt.X < box.X Then
        cx = box.X
      ElseIf pt.X > box.Right Then
        cx = box.Right
      Else
        cx = pt.X
      End If
      If pt.Y < box.Y Then
        cy = box.Y
      ElseIf pt.Y > box.Bottom Then
        cy = box.Bottom
      Else
        cy = pt.Y
      End If
      Return New PointF(cx, cy)
    End Function
    ''' <summary>
    ''' Find point on rectangle boundary closest to point in.
    ''' </summary>
    ''' <param name="pt">Reference point.</param>
    ''' <param name="box">Rectangle to evaluate.</param>
    ''' <returns>The closest point on the box.</returns>
    Shared Function BoxClosestPoint(ByVal pt As Point, ByVal box As Rectangle) As Point
      ' Same rule as the PointF overload.
      If box.Contains(pt) Then Return pt
      Dim cx As Integer
      Dim cy As Integer
      If pt.X < box.X Then
        cx = box.X
      ElseIf pt.X > box.Right Then
        cx = box.Right
      Else
        cx = pt.X
      End If
      If pt.Y < box.Y Then
        cy = box.Y
      ElseIf pt.Y > box.Bottom Then
        cy = box.Bottom
      Else
        cy = pt.Y
      End If
      Return New Point(cx, cy)
    End Function


    ''' <summary>
    ''' Returns Nothing when pt lies inside the box, so callers must check. Otherwise the path runs
    ''' from pt through the box corners in clockwise screen order (y down) and closes back to pt. It
    ''' covers the box plus the wedge between pt and the box.
    ''' </summary>
    Shared Function BoxViewCone(ByVal pt As PointF, ByVal box As RectangleF) As GraphicsPath
      If box.Contains(pt) Then Return Nothing

      Dim c As PointF() = New PointF(3) {}
      c(0) = New PointF(box.Left, box.Top)
      c(1) = New PointF(box.Right, box.Top)
      c(2) = New PointF(box.Right, box.Bottom)
      c(3) = New PointF(box.Left, box.Bottom)

      ' Room for pt plus up to four corners.
      Dim pp As List(Of PointF) = New List(Of PointF)(5)
      pp.Add(pt)
      ' Diagonal regions skip the corner nearest pt, so the outline is pt plus the three far
      ' corners. Edge regions use all four corners, starting just past the side that faces pt.
      If (pt.Y < box.Top AndAlso pt.X < box.Left) Then
        pp.Add(c(1))
        pp.Add(c(2))
        pp.Add(c(3))
      ElseIf (pt.Y < box.Top AndAlso pt.X >= box.Left AndAlso pt.X <= box.Right) Then
        pp.Add(c(1))
        pp.Add(c(2))
        pp.Add(c(3))
        pp.Add(c(0))
      ElseIf (pt.Y < box.Top AndAlso pt.X > box.Right) Then
        pp.Add(c(2))
        pp.Add(c(3))
        pp.Add(c(0))
      ElseIf (pt.Y >= box.Top AndAlso pt.Y <= box.Bottom AndAlso pt.X > box.Right) Then
        pp.Add(c(2))
        pp.Add(c(3))
        pp.Add(c(0))
        pp.Add(c(1))
      ElseIf (pt.Y > box.Bottom AndAlso pt.X > box.Right) Then
        pp.Add(c(3))
        pp.Add(c(0))
        pp.Add(c(1))
      ElseIf (pt.Y > box.Bottom AndAlso pt.X >= box.Left AndAlso pt.X <= box.Right) Then
        pp.Add(c(3))
        pp.Add(c(0))
        pp.Add(c(1))
        pp.Add(c(2))
      ElseIf (pt.Y > box.Bottom AndAlso pt.X < box.Left) Then
        pp.Add(c(0))
        pp.Add(c(1))
        pp.Add(c(2))
      ElseIf (pt.Y >= box.Top AndAlso pt.Y <= box.Bottom AndAlso pt.X < box.Left) Then
        pp.Add(c(0))
        pp.Add(c(1))
        pp.Add(c(2))
        pp.Add(c(3))
      End If

      Dim path As GraphicsPath = New GraphicsPath
      path.AddLines(pp.ToArray)
      path.CloseAllFigures()
      Return path
    End Function
#End Region

  End Class
End Namespace
