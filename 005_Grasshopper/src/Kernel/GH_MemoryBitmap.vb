' Keeps a 32-bit ARGB Bitmap's pixels locked from construction until ReleaseMemory or Release.
' While locked it offers byte-level reads and writes, sampling with wrap modes and bilinear
' interpolation, and a set of channel filters and blurs. Each pixel is four bytes in B, G, R, A
' order at Stride * y + 4 * x from Scan0. A writable lock also keeps a copy of the original bytes,
' so Release(False) can restore them. Most filters copy the locked bytes into a managed array,
' change that array and write it back in one step, while Blur changes the locked memory directly.
' Every pixel member reads m_data, so all of them need the lock still held.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Namespace Grasshopper.Kernel
  Public NotInheritable Class GH_MemoryBitmap

#Region " Members "

    ''' <summary>
    ''' This holds the active lock. It is Nothing once released, and that is how ReleaseMemory and
    ''' Release know there is nothing to unlock.
    ''' </summary>
    Protected m_data As BitmapData
    Protected m_source As Bitmap
    ''' <summary>
    ''' Only the Sample methods use this, through RemapX and RemapY. Direct pixel properties ignore
    ''' it.
    ''' </summary>
    Protected m_wrap As WrapMode
    Protected m_W As Integer
    Protected m_H As Integer
    ''' <summary>The pixels as they were when locked; Release(False) puts them back.</summary>
    Private m_backup As Byte()

#End Region

#Region " Constructors "

    Public Sub New(ByVal nSource As Bitmap)
      Me.New(nSource, WrapMode.Clamp, False)
    End Sub

    Public Sub New(ByVal nSource As Bitmap, ByVal for_reading_only As Boolean)
      Me.New(nSource, WrapMode.Clamp, for_reading_only)
    End Sub

    Public Sub New(ByVal nSource As Bitmap, ByVal nWrapMode As WrapMode)
      Me.New(nSource, nWrapMode, False)
    End Sub

    ''' <summary>
    ''' Only Format32bppArgb is accepted, because every offset in the class assumes four bytes per
    ''' pixel with alpha at byte 3. A read-only lock skips the backup, so Release(False) cannot
    ''' restore anything for it.
    ''' </summary>
    Public Sub New(ByVal nSource As Bitmap, ByVal nWrapMode As WrapMode, ByVal for_reading_only As Boolean)

      m_wrap = nWrapMode

      If nSource Is Nothing Then
        Throw New Exception("MemoryBitmap cannot be constuction from Null instance")
      End If

      If nSource.PixelFormat <> PixelFormat.Format32bppArgb Then
        Throw New Exception("MemoryBitmap does not support this pixel format")
      End If

      m_source = nSource
      m_W = m_source.Width
      m_H = m_source.Height

      Dim rec As New Rectangle(0, 0, m_W, m_H)
      If for_reading_only Then
        m_data = m_source.LockBits(rec, ImageLockMode.ReadOnly, nSource.PixelFormat)
      Else
        m_data = m_source.LockBits(rec, ImageLockMode.ReadWrite, nSource.PixelFormat)
        ' The backup covers the full Stride * height, row padding included. For example, a
        ' 10-pixel-wide image has a 40-byte stride, so 5 rows give 200 bytes.
        m_backup = New Byte(m_data.Stride * m_H - 1) {}
        Marshal.Copy(m_data.Scan0, m_backup, 0, m_backup.Length)
      End If

    End Sub

#End Region

#Region " Memory Handling "

    ''' <summary>
    ''' A second call does nothing. Changes made through the lock stay in the bitmap, and the backup
    ''' is not touched.
    ''' </summary>
    Public Sub ReleaseMemory()
      If (m_data IsNot Nothing) Then
        m_source.UnlockBits(m_data)
        m_data = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Unlocks the bitmap. With apply the changes made through this object stay in the bitmap;
    ''' without it the pixels are put back as they were when locked.
    ''' </summary>
    Public Sub Release(ByVal apply As Boolean)
      If (m_data Is Nothing) Then Return
      ' The restore must happen before UnlockBits, while Scan0 still points at the locked pixels.
      If (Not apply) AndAlso (m_backup IsNot Nothing) Then
        Marshal.Copy(m_backup, 0, m_data.Scan0, m_backup.Length)
      End If
      m_backup = Nothing
      ReleaseMemory()
    End Sub

#End Region

#Region " Pixel Access "

#Region " RGB Access "

    ''' <summary>
    ''' There is no bounds check, so x and y must lie within the image. For example, with Stride 40
    ''' the pixel (2, 1) has its alpha at byte 40 + 8 + 3 = 51.
    ''' </summary>
    Default Public ReadOnly Property A(ByVal x As Integer, ByVal y As Integer) As Byte
      Get
        Return Marshal.ReadByte(m_data.Scan0, m_data.Stride * y + 4 * x + 3)
      End Get
    End Property

    Public ReadOnly Property R(ByVal x As Integer, ByVal y As Integer) As Byte
      Get
        Return Marshal.ReadByte(m_data.Scan0, m_data.Stride * y + 4 * x + 2)
      End Get
    End Property

    Public ReadOnly Property G(ByVal x As Integer, ByVal y As Integer) As Byte
      Get
        Return Marshal.ReadByte(m_data.Scan0, m_data.Stride * y + 4 * x + 1)
      End Get
    End Property

    Public ReadOnly Property B(ByVal x As Integer, ByVal y As Integer) As Byte
      Get
        Return Marshal.ReadByte(m_data.Scan0, m_data.Stride * y + 4 * x + 0)
      End Get
    End Property

    ''' <summary>
    ''' The setter writes all four bytes, so it needs a writable lock.
    ''' </summary>
    Public Property Colour(ByVal x As Integer, ByVal y As Integer) As System.Drawing.Color
      Get
        Return Color.FromArgb(A(x, y), R(x, y), G(x, y), B(x, y))
      End Get
      Set(ByVal value As System.Drawing.Color)
        Dim i As Integer = m_data.Stride * y + 4 * x
        Marshal.WriteByte(m_data.Scan0, i + 3, value.A)
        Marshal.WriteByte(m_data.Scan0, i + 2, value.R)
        Marshal.WriteByte(m_data.Scan0, i + 1, value.G)
        Marshal.WriteByte(m_data.Scan0, i + 0, value.B)
      End Set
    End Property

    Public ReadOnly Property Width As Integer
      Get
        Return m_W
      End Get
    End Property

    Public ReadOnly Property Height As Integer
      Get
        Return m_H
      End Get
    End Property

#End Region

#Region " Positional Adjustments "

    ''' <summary>
    ''' Clamp returns -1 as a "no pixel" marker for out-of-range columns. Tile and TileFlipY wrap x
    ''' into the width. TileFlipX and TileFlipXY wrap into twice the width and reflect the upper
    ''' half: with width 4, a wrapped value of 5 becomes 8 - 1 - 5 = 2.
    ''' </summary>
    Protected Function RemapX(ByVal x As Int32) As Int32

      Select Case m_wrap
        Case WrapMode.Clamp
          If x < 0 OrElse x >= m_W Then Return -1
          Return x

        Case WrapMode.Tile, WrapMode.TileFlipY
          Return GH_MathUtil.WrapInteger(x, m_W)

        Case WrapMode.TileFlipXY, WrapMode.TileFlipX
          x = GH_MathUtil.WrapInteger(x, 2 * m_W)
          If x >= m_W Then
            'Use mirroring instead of duplicating
            x = 2 * m_W - 1 - x
          End If
          Return x
      End Select

    End Function

    ''' <summary>
    ''' This mirrors RemapX, but reflection applies to TileFlipY and TileFlipXY, while TileFlipX
    ''' only tiles rows.
    ''' </summary>
    Protected Function RemapY(ByVal y As Int32) As Int32

      Select Case m_wrap
        Case WrapMode.Clamp
          If y < 0 OrElse y >= m_H Then Return -1
          Return y

        Case WrapMode.Tile, WrapMode.TileFlipX
          Return GH_MathUtil.WrapInteger(y, m_H)

        Case WrapMode.TileFlipXY, WrapMode.TileFlipY
          y = GH_MathUtil.WrapInteger(y, 2 * m_H)
          If y >= m_H Then
            'Use mirroring instead of duplicating
            y = 2 * m_H - 1 - y
          End If
          Return y
      End Select

    End Function

#End Region

#Region " Sampling "

    ''' <summary>
    ''' Floors each coordinate, remaps that column or row and the next one, and keeps the fractional
    ''' part as the weight. For example, x = 2.3 gives x0 = 2, x1 = 3 and xt = 0.3, and x = -0.5
    ''' floors to -1 with xt = 0.5. The function always returns True.
    ''' </summary>
    Protected Function InterpolateSample(ByVal x As Double, ByVal y As Double, ByRef x0 As Int32, ByRef x1 As Int32, ByRef xt As Double, ByRef y0 As Int32, ByRef y1 As Int32, ByRef yt As Double) As Boolean

      Dim _x = Convert.ToInt32(Math.Floor(x))
      x0 = RemapX(_x + 0)
      x1 = RemapX(_x + 1)
      xt = x - _x

      Dim _y = Convert.ToInt32(Math.Floor(y))
      y0 = RemapY(_y + 0)
      y1 = RemapY(_y + 1)
      yt = y - _y

      Return True

    End Function

    ''' <summary>
    ''' This returns False and leaves col unchanged only when Clamp puts the pixel outside the
    ''' image.
    ''' </summary>
    Public Function Sample(ByVal x As Int32, ByVal y As Int32, ByRef col As Color) As Boolean

      x = RemapX(x)
      y = RemapY(y)

      If x < 0 OrElse y < 0 Then Return False

      col = Colour(x, y)
      Return True

    End Function

    Public Function Sample(ByVal x As Double, ByVal y As Double, ByRef col As Color) As Boolean

      Dim x0 As Integer
      Dim x1 As Integer
      Dim xt As Double
      Dim y0 As Integer
      Dim y1 As Integer
      Dim yt As Double
      If Not InterpolateSample(x, y, x0, x1, xt, y0, y1, yt) Then Return False

      ' When both columns are outside, the sample is Transparent. When only one is outside, the
      ' other is used twice, so the result is the edge pixel. For example, with Clamp and width 4,
      ' x = 3.6 gives x1 = -1, which becomes 3.
      If x0 < 0 Then
        If x1 < 0 Then
          col = Color.Transparent
          Return True
        End If
        'Degenerate in X direction
        x0 = x1
      ElseIf x1 < 0 Then
        'Degenerate in other X direction
        x1 = x0
      End If
      If y0 < 0 Then
        If y1 < 0 Then
          col = Color.Transparent
          Return True
        End If
        'Degenerate in Y direction
        y0 = y1
      ElseIf y1 < 0 Then
        'Degenerate in other Y direction
        y1 = y0
      End If

      Dim c00 = Colour(x0, y0)
      Dim c10 = Colour(x1, y0)
      Dim c01 = Colour(x0, y1)
      Dim c11 = Colour(x1, y1)

      ' Interpolating along x for both rows and then along y between them gives bilinear
      ' filtering.
      Dim c0 = Blend(c00, c10, xt)
      Dim c1 = Blend(c01, c11, xt)
      col = Blend(c0, c1, yt)
      Return True

    End Function

#End Region

#Region " Linear Interpolation "

    ''' <summary>
    ''' Convert.ToInt32 rounds halves to even, so blending 10 to 20 at t = 0.25 gives 12.5, which
    ''' becomes 12.
    ''' </summary>
    Private Function Blend(ByVal b0 As Int32, ByVal b1 As Int32, ByVal t As Double) As Byte
      Dim result = Convert.ToInt32(b0 + t * (b1 - b0))
      If result < 0 Then
        result = 0
      ElseIf result > 255 Then
        result = 255
      End If
      Return Convert.ToByte(result)
    End Function

    Private Function Blend(ByVal c0 As Color, ByVal c1 As Color, ByVal t As Double) As Color

      Dim alpha = Blend(c0.A, c1.A, t)
      Dim red = Blend(c0.R, c1.R, t)
      Dim green = Blend(c0.G, c1.G, t)
      Dim blue = Blend(c0.B, c1.B, t)

      Return Color.FromArgb(alpha, red, green, blue)
    End Function

#End Region

#End Region

#Region " Channel Filters "

    ''' <summary>
    ''' The copy includes row padding, so WritePixels puts back every byte of the locked buffer.
    ''' </summary>
    Private Function ReadPixels() As Byte()
      Dim bytes(m_data.Stride * m_H - 1) As Byte
      Marshal.Copy(m_data.Scan0, bytes, 0, bytes.Length)
      Return bytes
    End Function

    Private Sub WritePixels(ByVal bytes As Byte())
      Marshal.Copy(bytes, 0, m_data.Scan0, bytes.Length)
    End Sub

    ''' <summary>Byte offsets of the channels within a pixel (stored as B, G, R, A).</summary>
    Private Shared Function ChannelOffsets(ByVal channels As GH_BitmapChannel) As List(Of Integer)
      Dim offsets As New List(Of Integer)
      If (channels And GH_BitmapChannel.B) = GH_BitmapChannel.B Then offsets.Add(0)
      If (channels And GH_BitmapChannel.G) = GH_BitmapChannel.G Then offsets.Add(1)
      If (channels And GH_BitmapChannel.R) = GH_BitmapChannel.R Then offsets.Add(2)
      If (channels And GH_BitmapChannel.A) = GH_BitmapChannel.A Then offsets.Add(3)
      Return offsets
    End Function

    ''' <summary>True when any pixel is not fully opaque.</summary>
    Public ReadOnly Property HasAlphaChannel As Boolean
      Get
        For y As Integer = 0 To m_H - 1
          For x As Integer = 0 To m_W - 1
            If A(x, y) < 255 Then Return True
          Next
        Next
        Return False
      End Get
    End Property

    ''' <summary>Sets the given channels of every pixel to one value.</summary>
    Public Sub Filter_Equalize(ByVal channels As GH_BitmapChannel, ByVal value As Byte)
      Dim offsets = ChannelOffsets(channels)
      Dim bytes = ReadPixels()
      For y As Integer = 0 To m_H - 1
        For x As Integer = 0 To m_W - 1
          Dim i As Integer = m_data.Stride * y + 4 * x
          For Each offset As Integer In offsets
            bytes(i + offset) = value
          Next
        Next
      Next
      WritePixels(bytes)
    End Sub

    ''' <summary>Multiplies the given channels of every pixel by a factor (results clipped to 0..255).</summary>
    Public Sub Filter_Multiply(ByVal channels As GH_BitmapChannel, ByVal factor As Double)
      Dim offsets = ChannelOffsets(channels)
      Dim bytes = ReadPixels()
      For y As Integer = 0 To m_H - 1
        For x As Integer = 0 To m_W - 1
          Dim i As Integer = m_data.Stride * y + 4 * x
          For Each offset As Integer In offsets
            ' Math.Round rounds halves to even before clipping. For example, 100 * 1.5 gives 150,
            ' while 200 * 1.5 gives 300, which is clipped to 255.
            bytes(i + offset) = CByte(Math.Max(0.0, Math.Min(255.0, Math.Round(bytes(i + offset) * factor))))
          Next
        Next
      Next
      WritePixels(bytes)
    End Sub

    ''' <summary>Copies one channel into another for every pixel.</summary>
    Public Sub CopyChannel(ByVal source As GH_BitmapChannel, ByVal target As GH_BitmapChannel)
      ' Only offsets are compared, so copying a channel onto itself leaves the pixels unchanged.
      Dim s As Integer = ChannelOffsets(source)(0)
      Dim t As Integer = ChannelOffsets(target)(0)
      Dim bytes = ReadPixels()
      For y As Integer = 0 To m_H - 1
        For x As Integer = 0 To m_W - 1
          Dim i As Integer = m_data.Stride * y + 4 * x
          bytes(i + t) = bytes(i + s)
        Next
      Next
      WritePixels(bytes)
    End Sub

    ''' <summary>Replaces the colour of every pixel, alpha kept, by what the function makes of it.</summary>
    Private Sub MapColours(ByVal map As Func(Of Color, Color))
      ' The alpha returned by map is discarded, and the pixel's own alpha byte stays.
      Dim bytes = ReadPixels()
      For y As Integer = 0 To m_H - 1
        For x As Integer = 0 To m_W - 1
          Dim i As Integer = m_data.Stride * y + 4 * x
          Dim c As Color = map(Color.FromArgb(bytes(i + 3), bytes(i + 2), bytes(i + 1), bytes(i)))
          bytes(i + 2) = c.R
          bytes(i + 1) = c.G
          bytes(i) = c.B
        Next
      Next
      WritePixels(bytes)
    End Sub

    ''' <summary>Shows the brightness of every pixel as grey.</summary>
    Public Sub Filter_GreyScale()
      MapColours(Function(c)
                   ' GetBrightness is the HSL lightness (max + min) / 2. For pure red that is 0.5,
                   ' so 127.5 rounds to 128.
                   Dim v As Integer = Convert.ToInt32(255 * c.GetBrightness())
                   Return Color.FromArgb(v, v, v)
                 End Function)
    End Sub

    ''' <summary>Moves every pixel towards its brightness as grey by the factor (0 keeps the colours, 1 is full grey).</summary>
    Public Sub Filter_GreyScale(ByVal factor As Double)
      MapColours(Function(c)
                   Dim v As Double = 255 * c.GetBrightness()
                   ' Each channel moves towards the grey value v by the factor. Results are
                   ' clipped, so factors outside 0..1 overshoot without wrapping.
                   Return Color.FromArgb(Mix(c.R, v, factor), Mix(c.G, v, factor), Mix(c.B, v, factor))
                 End Function)
    End Sub

    ''' <summary>Scales the given channels of every pixel about the middle value 128 (factors below 1 lower the contrast).</summary>
    Public Sub Filter_Contrast(ByVal channels As GH_BitmapChannel, ByVal factor As Double)
      Dim offsets = ChannelOffsets(channels)
      Dim bytes = ReadPixels()
      For y As Integer = 0 To m_H - 1
        For x As Integer = 0 To m_W - 1
          Dim i As Integer = m_data.Stride * y + 4 * x
          For Each offset As Integer In offsets
            ' Mix(128, value, factor) is 128 + factor * (value - 128). For example, 200 at factor
            ' 0.5 gives 164, and at factor 2 it gives 272, which is clipped to 255.
            bytes(i + offset) = Mix(128, bytes(i + offset), factor)
          Next
        Next
      Next
      WritePixels(bytes)
    End Sub

    ''' <summary>a + t·(b − a), rounded and clipped to a byte.</summary>
    Private Shared Function Mix(ByVal a As Double, ByVal b As Double, ByVal t As Double) As Byte
      ' Clipping happens before CByte, so the conversion never overflows.
      Return CByte(Math.Max(0.0, Math.Min(255.0, Math.Round(a + t * (b - a)))))
    End Function

    ''' <summary>Shows the saturation of every pixel as grey.</summary>
    Public Sub Filter_SatScale()
      MapColours(Function(c)
                   Dim v As Integer = Convert.ToInt32(255 * c.GetSaturation())
                   Return Color.FromArgb(v, v, v)
                 End Function)
    End Sub

    ''' <summary>Shows the hue of every pixel as the fully saturated colour of that hue.</summary>
    Public Sub Filter_SpectrumScale()
      ' GetHue runs from 0 to 360, so dividing by 60 gives six sectors, and Mod 6 folds a hue of
      ' exactly 360 into sector 0. For example, hue 90 gives h = 1.5, sector 1 and f = 128, which
      ' produces (127, 255, 0). Greys have hue 0 and come out red.
      MapColours(Function(c)
                   Dim h As Double = c.GetHue() / 60.0
                   Dim sector As Integer = CInt(Math.Floor(h)) Mod 6
                   Dim f As Integer = Convert.ToInt32(255 * (h - Math.Floor(h)))
                   Select Case sector
                     Case 0 : Return Color.FromArgb(255, f, 0)
                     Case 1 : Return Color.FromArgb(255 - f, 255, 0)
                     Case 2 : Return Color.FromArgb(0, 255, f)
                     Case 3 : Return Color.FromArgb(0, 255 - f, 255)
                     Case 4 : Return Color.FromArgb(f, 0, 255)
                     Case Else : Return Color.FromArgb(255, 0, 255 - f)
                   End Select
                 End Function)
    End Sub

    ''' <summary>
    ''' Fades the alpha towards the given value over the padding width at each side: the outermost
    ''' pixels get that value, pixels the padding width in keep their own.
    ''' </summary>
    Public Sub Filter_AlphaEdges(ByVal edges As Padding, ByVal alpha As Integer)
      ' The weight t is the distance from the nearest padded side divided by that side's padding,
      ' and the smallest value over all sides wins. For example, with Left = 4 and target alpha 0,
      ' the pixel at x = 1 gets t = 0.25, so alpha 200 becomes 50. A side with zero padding never
      ' passes its test, so it is never divided by.
      Dim bytes = ReadPixels()
      For y As Integer = 0 To m_H - 1
        For x As Integer = 0 To m_W - 1
          Dim t As Double = 1.0
          If x < edges.Left Then t = Math.Min(t, x / edges.Left)
          If (m_W - 1 - x) < edges.Right Then t = Math.Min(t, (m_W - 1 - x) / edges.Right)
          If y < edges.Top Then t = Math.Min(t, y / edges.Top)
          If (m_H - 1 - y) < edges.Bottom Then t = Math.Min(t, (m_H - 1 - y) / edges.Bottom)
          ' Pixels at least the padding width in from every side keep their alpha.
          If t >= 1.0 Then Continue For
          Dim i As Integer = m_data.Stride * y + 4 * x + 3
          bytes(i) = CByte(Math.Max(0, Math.Min(255, Convert.ToInt32(alpha + t * (bytes(i) - alpha)))))
        Next
      Next
      WritePixels(bytes)
    End Sub

    ''' <summary>
    ''' Box-blurs the alpha channel only, with the given horizontal and vertical radius, the given
    ''' number of times. Colours are left alone.
    ''' </summary>
    Public Sub Filter_BlurAlpha(ByVal radiusX As Integer, ByVal radiusY As Integer, ByVal iterations As Integer)
      ' Alpha is pulled into a Double grid, so repeated passes do not round between iterations. It
      ' is rounded and clipped only when written back. With zero iterations each alpha byte is
      ' written back unchanged.
      Dim bytes = ReadPixels()
      Dim alpha(m_W - 1, m_H - 1) As Double
      For y As Integer = 0 To m_H - 1
        For x As Integer = 0 To m_W - 1
          alpha(x, y) = bytes(m_data.Stride * y + 4 * x + 3)
        Next
      Next
      For n As Integer = 1 To iterations
        ' A box average is separable, so one horizontal and one vertical pass equal a full
        ' rectangle. Each pass reads the old grid and returns a new one.
        alpha = BoxAverage(alpha, radiusX, 0)
        alpha = BoxAverage(alpha, 0, radiusY)
      Next
      For y As Integer = 0 To m_H - 1
        For x As Integer = 0 To m_W - 1
          bytes(m_data.Stride * y + 4 * x + 3) = CByte(Math.Max(0, Math.Min(255, Convert.ToInt32(alpha(x, y)))))
        Next
      Next
      WritePixels(bytes)
    End Sub

    ''' <summary>Averages every value with its neighbours within the radius; the edges average fewer.</summary>
    Private Function BoxAverage(ByVal values As Double(,), ByVal rx As Integer, ByVal ry As Integer) As Double(,)
      ' The pixel itself is always in the window, so count is never zero. At x = 0 with rx = 1,
      ' two values are averaged, not three.
      Dim result(m_W - 1, m_H - 1) As Double
      For y As Integer = 0 To m_H - 1
        For x As Integer = 0 To m_W - 1
          Dim sum As Double = 0
          Dim count As Integer = 0
          For j As Integer = Math.Max(0, y - ry) To Math.Min(m_H - 1, y + ry)
            For i As Integer = Math.Max(0, x - rx) To Math.Min(m_W - 1, x + rx)
              sum += values(i, j)
              count += 1
            Next
          Next
          result(x, y) = sum / count
        Next
      Next
      Return result
    End Function

#End Region

#Region " Filtering "

    ''' <summary>
    ''' Each round runs a 1x3 horizontal pass and a 3x1 vertical pass. Neither pass writes the first
    ''' and last column or row of its direction, so those edge pixels stay as they were.
    ''' </summary>
    Public Sub Blur(ByVal amount As Int32)

      For i As Integer = 1 To amount
        Blur_Horizontal()
        Blur_Vertical()
      Next

    End Sub

    ''' <summary>The given number of rounds of the plain average of every pixel with its four neighbours.</summary>
    Public Sub Filter_Blur(ByVal iterations As Int32)
      Filter_Blur(iterations, 1, 1)
    End Sub

    ''' <summary>
    ''' Each round averages every pixel with its four neighbours, the pixel itself weighing
    ''' centreWeight and each neighbour sideWeight (6 and 1 blur lightly, 1 and 1 strongly). Pixels
    ''' at the edges average the neighbours they have. All four channels are blurred.
    ''' </summary>
    Public Sub Filter_Blur(ByVal iterations As Int32, ByVal centreWeight As Int32, ByVal sideWeight As Int32)
      ' Each round reads a fresh copy and writes into a separate clone, so all neighbours used in
      ' a round are the values from before that round. For example, an interior pixel with weights
      ' 6 and 1 divides by 10, and a corner with weights 1 and 1 divides by 3.
      Dim stride As Integer = m_data.Stride
      For n As Integer = 1 To iterations
        Dim bytes = ReadPixels()
        Dim result = DirectCast(bytes.Clone(), Byte())
        For y As Integer = 0 To m_H - 1
          For x As Integer = 0 To m_W - 1
            Dim i As Integer = stride * y + 4 * x
            For c As Integer = 0 To 3
              Dim sum As Double = centreWeight * bytes(i + c)
              Dim weight As Double = centreWeight
              If x > 0 Then sum += sideWeight * bytes(i + c - 4) : weight += sideWeight
              If x < m_W - 1 Then sum += sideWeight * bytes(i + c + 4) : weight += sideWeight
              If y > 0 Then sum += sideWeight * bytes(i + c - stride) : weight += sideWeight
              If y < m_H - 1 Then sum += sideWeight * bytes(i + c + stride) : weight += sideWeight
              ' When the total weight is zero the pixel keeps its value, because result starts as
              ' a clone.
              If weight > 0 Then result(i + c) = CByte(Math.Max(0.0, Math.Min(255.0, Math.Round(sum / weight))))
            Next
          Next
        Next
        WritePixels(result)
      Next
    End Sub

    ''' <summary>
    ''' This writes straight back into the locked memory, so the left neighbour read here is already
    ''' the averaged value from the previous step of the same row. Three bytes sum to at most 765,
    ''' and a third of that fits in a byte. Convert.ToByte rounds halves to even.
    ''' </summary>
    Private Sub Blur_Horizontal()

      Dim rb As Double = 1.0 / 3.0
      Dim h, alpha, red, green, blue As Int32

      For y = 0 To m_H - 1
        h = m_data.Stride * y
        For x = 1 To m_W - 2

          alpha = Marshal.ReadByte(m_data.Scan0, h + (4 * x + 3)) 'A
          red = Marshal.ReadByte(m_data.Scan0, h + (4 * x + 2)) 'R
          green = Marshal.ReadByte(m_data.Scan0, h + (4 * x + 1)) 'G
          blue = Marshal.ReadByte(m_data.Scan0, h + (4 * x + 0)) 'B

          alpha += Marshal.ReadByte(m_data.Scan0, h + (4 * (x - 1) + 3)) 'A
          red += Marshal.ReadByte(m_data.Scan0, h + (4 * (x - 1) + 2)) 'R
          green += Marshal.ReadByte(m_data.Scan0, h + (4 * (x - 1) + 1)) 'G
          blue += Marshal.ReadByte(m_data.Scan0, h + (4 * (x - 1) + 0)) 'B

          alpha += Marshal.ReadByte(m_data.Scan0, h + (4 * (x + 1) + 3)) 'A
          red += Marshal.ReadByte(m_data.Scan0, h + (4 * (x + 1) + 2)) 'R
          green += Marshal.ReadByte(m_data.Scan0, h + (4 * (x + 1) + 1)) 'G
          blue += Marshal.ReadByte(m_data.Scan0, h + (4 * (x + 1) + 0)) 'B

          Marshal.WriteByte(m_data.Scan0, h + (4 * x + 3), Convert.ToByte(alpha * rb)) 'A
          Marshal.WriteByte(m_data.Scan0, h + (4 * x + 2), Convert.ToByte(red * rb)) 'R
          Marshal.WriteByte(m_data.Scan0, h + (4 * x + 1), Convert.ToByte(green * rb)) 'G
          Marshal.WriteByte(m_data.Scan0, h + (4 * x + 0), Convert.ToByte(blue * rb)) 'B

        Next
      Next

    End Sub

    ''' <summary>
    ''' This works column by column in place, so the pixel above has already been replaced by its
    ''' averaged value when it is read.
    ''' </summary>
    Private Sub Blur_Vertical()

      Dim rb As Double = 1.0 / 3.0
      Dim alpha, red, green, blue As Int32

      For x = 0 To m_W - 1
        Dim h1 As Int32 = 4 * x
        For y = 1 To m_H - 2

          Dim hm As Int32 = m_data.Stride * (y - 1) + h1
          Dim h0 As Int32 = m_data.Stride * (y + 0) + h1
          Dim hp As Int32 = m_data.Stride * (y + 1) + h1

          alpha = Marshal.ReadByte(m_data.Scan0, h0 + 3) 'A
          red = Marshal.ReadByte(m_data.Scan0, h0 + 2) 'R
          green = Marshal.ReadByte(m_data.Scan0, h0 + 1) 'G
          blue = Marshal.ReadByte(m_data.Scan0, h0 + 0) 'B

          alpha += Marshal.ReadByte(m_data.Scan0, hm + 3) 'A
          red += Marshal.ReadByte(m_data.Scan0, hm + 2) 'R
          green += Marshal.ReadByte(m_data.Scan0, hm + 1) 'G
          blue += Marshal.ReadByte(m_data.Scan0, hm + 0) 'B

          alpha += Marshal.ReadByte(m_data.Scan0, hp + 3) 'A
          red += Marshal.ReadByte(m_data.Scan0, hp + 2) 'R
          green += Marshal.ReadByte(m_data.Scan0, hp + 1) 'G
          blue += Marshal.ReadByte(m_data.Scan0, hp + 0) 'B

          Marshal.WriteByte(m_data.Scan0, h0 + 3, Convert.ToByte(alpha * rb)) 'A
          Marshal.WriteByte(m_data.Scan0, h0 + 2, Convert.ToByte(red * rb)) 'R
          Marshal.WriteByte(m_data.Scan0, h0 + 1, Convert.ToByte(green * rb)) 'G
          Marshal.WriteByte(m_data.Scan0, h0 + 0, Convert.ToByte(blue * rb)) 'B

        Next
      Next

    End Sub

#End Region

  End Class
End Namespace
