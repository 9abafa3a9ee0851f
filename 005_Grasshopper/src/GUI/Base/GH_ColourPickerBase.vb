Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel
Imports Point4d = Rhino.Geometry.Point4d

Namespace Grasshopper.GUI.Base
  ''' <summary>
  ''' Colour spaces of the colour picker cube.
  ''' </summary>
  Public Enum GH_ColourSpace
    ''' <summary>
    ''' Neither member is 0. Every conversion tests only for RGB, so an unset field of this type (0)
    ''' is treated as HSV.
    ''' </summary>
    RGB = 1
    HSV = 2
  End Enum

  ''' <summary>
  ''' A colour picker drawn into Bounds: three mode boxes (screen sample, RGB cube, HSV cube), the
  ''' colour cube with its slice, and one slider per channel plus alpha. Controls and canvas
  ''' objects host it and pass their mouse input on in the same coordinates.
  ''' </summary>
  Public Class GH_ColourPickerBase
    Private m_colour As Color = Color.White
    ''' <summary>
    ''' Set only through SetupColourPicker. It goes unchanged into every ColorChanged event and
    ''' fills the left half of the swatch.
    ''' </summary>
    Private m_original As Color = Color.White
    Private m_space As GH_ColourSpace = GH_ColourSpace.HSV
    ''' <summary>
    ''' The current colour as four values from 0 to 1 in the current space: X, Y and Z are R, G, B
    ''' or H, S, V, and W is alpha. Every edit goes through these values, and m_colour is derived
    ''' from them by ToColour.
    ''' </summary>
    Private m_channels As Point4d
    Private m_bounds As Rectangle
    Private m_font As Font
    Private m_scale As Single = 1.0F
    Private m_display As Single = 1.0F
    ''' <summary>
    ''' Built lazily by Cube from CubeBox, the space and the channels. Set to Nothing whenever any
    ''' of these changes, so the next access rebuilds it.
    ''' </summary>
    Private m_cube As GH_ColourCube
    Private m_showAlpha As Boolean = True
    Private m_showChannels As Boolean = True

    ' 0..3 = channel drag, 4 = slice, 5 = depth rail, 6 = screen sample, -1 = none.
    Private m_drag As Integer = -1
    ''' <summary>
    ''' Holds the text box opened by MouseDoubleClick, which writes the typed value back through
    ''' AssignChannelText.
    ''' </summary>
    Private m_input As ChannelInput

    Public Event ColorChanged(ByVal sender As Object, ByVal e As GH_ColourPickerEventArgs)

    Public Sub New()
      SetupColourPicker(Color.White, Color.White, GH_ColourSpace.HSV)
    End Sub

    ''' <summary>
    ''' Sets the colour, the colour it started from and the cube space.
    ''' </summary>
    Public Sub SetupColourPicker(ByVal colour As Color, ByVal original As Color, ByVal space As GH_ColourSpace)
      m_colour = colour
      m_original = original
      m_space = space
      ' The channels are recomputed in the new space. Neither this method nor the Colour or
      ' ColourSpace setters that call it raise ColorChanged.
      m_channels = ToChannels(colour, space)
      m_cube = Nothing
    End Sub

#Region "Properties"
    Public Property Colour As Color
      Get
        Return m_colour
      End Get
      Set(ByVal value As Color)
        SetupColourPicker(value, m_original, m_space)
      End Set
    End Property
    Public ReadOnly Property Original As Color
      Get
        Return m_original
      End Get
    End Property
    Public Property ColourSpace As GH_ColourSpace
      Get
        Return m_space
      End Get
      Set(ByVal value As GH_ColourSpace)
        ' Switching space keeps the colour and re-expresses it. For example, opaque pure red is
        ' (1, 0, 0, 1) in RGB, and in HSV its hue is 0 with S and V both 1.
        SetupColourPicker(m_colour, m_original, value)
      End Set
    End Property
    Public Property Bounds As Rectangle
      Get
        Return m_bounds
      End Get
      Set(ByVal value As Rectangle)
        ' Only a changed rectangle drops the cached cube, so assigning the same bounds on every
        ' paint keeps it.
        If value <> m_bounds Then m_cube = Nothing
        m_bounds = value
      End Set
    End Property
    Public Property Font As Font
      Get
        ' Falls back to GH_FontServer.StandardAdjusted while no font has been set.
        Return If(m_font, GH_FontServer.StandardAdjusted)
      End Get
      Set(ByVal value As Font)
        m_font = value
      End Set
    End Property
    ''' <summary>Scale of the drawing relative to the screen (for canvas zoom).</summary>
    Public Property DisplayScale As Single
      Get
        Return m_display
      End Get
      Set(ByVal value As Single)
        m_display = value
      End Set
    End Property
    Public Sub SetUiScaling(ByVal factor As Single)
      ' The factor is clamped so that zero or negative values still give 5-pixel mode boxes (20 *
      ' 0.25).
      m_scale = Math.Max(0.25F, factor)
      m_cube = Nothing
    End Sub
    Public Property ShowAlphaSlider As Boolean
      Get
        Return m_showAlpha
      End Get
      Set(ByVal value As Boolean)
        m_showAlpha = value
        m_cube = Nothing
      End Set
    End Property
    Public Property ShowChannelSliders As Boolean
      Get
        Return m_showChannels
      End Get
      Set(ByVal value As Boolean)
        m_showChannels = value
        m_cube = Nothing
      End Set
    End Property
#End Region

#Region "Layout"
    Private ReadOnly Property ModeSize As Integer
      Get
        Return Convert.ToInt32(20 * m_scale)
      End Get
    End Property
    Private ReadOnly Property ChannelHeight As Integer
      Get
        ' Rows are never shorter than the font height plus 4, so large fonts still fit the label.
        Return Math.Max(Convert.ToInt32(14 * m_scale), Font.Height + 4)
      End Get
    End Property
    Private ReadOnly Property ChannelCount As Integer
      Get
        If Not m_showChannels Then Return 0
        ' The alpha row appears only together with the channel rows; with the channel rows hidden
        ' the count is 0.
        Return If(m_showAlpha, 4, 3)
      End Get
    End Property
    ''' <summary>
    ''' Height the picker needs at the given width.
    ''' </summary>
    Public Function DesiredHeight(ByVal width As Integer) As Integer
      ' The sum is the mode row, a 4-pixel gap, a square cube as wide as the picker, each channel
      ' row plus a 2-pixel gap, and 2 at the bottom. At scale 1 with four 14-pixel rows and width
      ' 200, this is 20 + 4 + 200 + 64 + 2 = 290. At that height CubeBox gets exactly 200.
      Return ModeSize + 4 + width + ChannelCount * (ChannelHeight + 2) + 2
    End Function

    Public ReadOnly Property SRCSpaceBox As Rectangle
      Get
        ' The three mode boxes sit in a row with 2-pixel gaps; at ModeSize 20 their left edges are
        ' 0, 22 and 44 from Bounds.Left.
        Return New Rectangle(m_bounds.Left, m_bounds.Top, ModeSize, ModeSize)
      End Get
    End Property
    Public ReadOnly Property RGBSpaceBox As Rectangle
      Get
        Return New Rectangle(m_bounds.Left + ModeSize + 2, m_bounds.Top, ModeSize, ModeSize)
      End Get
    End Property
    Public ReadOnly Property HSVSpaceBox As Rectangle
      Get
        Return New Rectangle(m_bounds.Left + 2 * (ModeSize + 2), m_bounds.Top, ModeSize, ModeSize)
      End Get
    End Property
    Private ReadOnly Property CubeBox As Rectangle
      Get
        Dim top As Integer = m_bounds.Top + ModeSize + 4
        Dim bottom As Integer = m_bounds.Bottom - ChannelCount * (ChannelHeight + 2) - 2
        ' The cube fills the space between the mode row and the channel rows. Its side is the
        ' smaller of the width and the free height, never under 4, and it is centred horizontally.
        ' A 300-wide picker with 200 free gives side 200 at offset 50.
        Dim side As Integer = Math.Max(4, Math.Min(m_bounds.Width, bottom - top))
        Return New Rectangle(m_bounds.Left + (m_bounds.Width - side) \ 2, top, side, side)
      End Get
    End Property
    Public ReadOnly Property Cube As GH_ColourCube
      Get
        If m_cube Is Nothing Then m_cube = New GH_ColourCube(CubeBox, m_space, m_channels)
        Return m_cube
      End Get
    End Property
    Private Function ChannelBox(ByVal index As Integer) As Rectangle
      ' Indices past the visible rows give an empty box, so ChannelBox3 is empty without alpha and
      ' all four are empty when the channel rows are hidden.
      If index >= ChannelCount Then Return Rectangle.Empty
      Dim h As Integer = ChannelHeight
      ' Rows stack up from the bottom edge. With four 14-pixel rows, row 0 starts at Bottom - 64
      ' and row 3 at Bottom - 16.
      Dim top As Integer = m_bounds.Bottom - (ChannelCount - index) * (h + 2)
      Return New Rectangle(m_bounds.Left, top, m_bounds.Width, h)
    End Function
    Public ReadOnly Property ChannelBox0 As Rectangle
      Get
        Return ChannelBox(0)
      End Get
    End Property
    Public ReadOnly Property ChannelBox1 As Rectangle
      Get
        Return ChannelBox(1)
      End Get
    End Property
    Public ReadOnly Property ChannelBox2 As Rectangle
      Get
        Return ChannelBox(2)
      End Get
    End Property
    Public ReadOnly Property ChannelBox3 As Rectangle
      Get
        Return ChannelBox(3)
      End Get
    End Property
#End Region

#Region "Colour conversion"
    Private Shared Function ToChannels(ByVal colour As Color, ByVal space As GH_ColourSpace) As Point4d
      If space = GH_ColourSpace.RGB Then
        ' RGB channels are the bytes divided by 255, so a byte of 51 becomes 0.2.
        Return New Point4d(colour.R / 255.0, colour.G / 255.0, colour.B / 255.0, colour.A / 255.0)
      End If
      Dim hsv As New Rhino.Display.ColorHSV(colour)
      ' Otherwise H, S and V come from Rhino's ColorHSV, and alpha is scaled as in RGB.
      Return New Point4d(hsv.H, hsv.S, hsv.V, colour.A / 255.0)
    End Function
    Private Shared Function ToColour(ByVal channels As Point4d, ByVal space As GH_ColourSpace) As Color
      If space = GH_ColourSpace.RGB Then
        ' Color.FromArgb takes alpha first, so W leads. Each channel is scaled to the byte range
        ' and passed through GH_ColourCube.Clip.
        Return Color.FromArgb(GH_ColourCube.Clip(channels.W * 255), GH_ColourCube.Clip(channels.X * 255), GH_ColourCube.Clip(channels.Y * 255), GH_ColourCube.Clip(channels.Z * 255))
      End If
      ' Hue is capped at 0.9999 before conversion. The alpha of the HSV result is then replaced by
      ' FromArgb(alpha, rgb).
      Dim rgb As Color = New Rhino.Display.ColorHSV(channels.W, Math.Min(channels.X, 0.9999), channels.Y, channels.Z)
      Return Color.FromArgb(GH_ColourCube.Clip(channels.W * 255), rgb)
    End Function
    Private Function ChannelValue(ByVal index As Integer) As Double
      Select Case index
        Case 0
          Return m_channels.X
        Case 1
          Return m_channels.Y
        Case 2
          Return m_channels.Z
        Case Else
          Return m_channels.W
      End Select
    End Function
    Private Sub AssignChannels(ByVal channels As Point4d, ByVal intermediate As Boolean)
      m_channels = channels
      ' Every user edit ends here: the colour is re-derived, the cube dropped, and ColorChanged
      ' raised. intermediate is True while a drag is still running.
      m_colour = ToColour(channels, m_space)
      m_cube = Nothing
      RaiseEvent ColorChanged(Me, New GH_ColourPickerEventArgs(Me, m_colour, m_original, intermediate))
    End Sub
    Private Sub AssignChannel(ByVal index As Integer, ByVal value As Double, ByVal intermediate As Boolean)
      ' Out-of-range input is clamped, so dragging past the right end of a row (1.2) stores 1.
      value = Math.Max(0.0, Math.Min(1.0, value))
      Dim c As Point4d = m_channels
      Select Case index
        Case 0
          c.X = value
        Case 1
          c.Y = value
        Case 2
          c.Z = value
        Case Else
          c.W = value
      End Select
      AssignChannels(c, intermediate)
    End Sub
    Private Function ChannelName(ByVal index As Integer) As String
      If index = 3 Then Return "A"
      ' Indices 0 to 2 pick one letter from "RGB" or "HSV"; index 3 is always "A".
      If m_space = GH_ColourSpace.RGB Then Return "RGB".Substring(index, 1)
      Return "HSV".Substring(index, 1)
    End Function
    ''' <summary>
    ''' Text of a channel value: 0 to 255 for RGB and alpha, 0 to 1 for HSV.
    ''' </summary>
    Private Function ChannelText(ByVal index As Integer) As String
      Dim v As Double = ChannelValue(index)
      ' Convert.ToInt32 rounds halves to even, so 0.5 shows as 128 (from 127.5).
      If index = 3 OrElse m_space = GH_ColourSpace.RGB Then Return Convert.ToInt32(v * 255).ToString()
      Return v.ToString("0.000")
    End Function
    Private Sub AssignChannelText(ByVal index As Integer, ByVal text As String)
      Dim v As Double
      If Not GH_Convert.ToDouble(text, v, GH_Conversion.Secondary) Then Return
      ' RGB and alpha are typed as 0 to 255, so 128 becomes about 0.502. HSV values are taken as
      ' typed and then clamped to 0..1.
      If index = 3 OrElse m_space = GH_ColourSpace.RGB Then v /= 255.0
      AssignChannel(index, v, False)
    End Sub
#End Region

#Region "Display"
    Public Sub Render(ByVal G As Graphics)
      ' Bounds under 8 pixels in either direction draw nothing.
      If m_bounds.Width < 8 OrElse m_bounds.Height < 8 Then Return
      ' The saved state is restored at the end, so the smoothing mode does not leak into the
      ' host's later drawing.
      Dim state As GraphicsState = G.Save()
      G.SmoothingMode = SmoothingMode.HighQuality

      ' The screen-sample box shows the current colour and is outlined as active only while a
      ' sample drag runs.
      RenderModeBox(G, SRCSpaceBox, m_colour, m_drag = 6)
      RenderModeBox(G, RGBSpaceBox, Color.FromArgb(255, 60, 120), m_space = GH_ColourSpace.RGB)
      RenderModeBox(G, HSVSpaceBox, Color.FromArgb(255, 200, 0), m_space = GH_ColourSpace.HSV)
      ' Original and current colour side by side, right of the mode boxes.
      Dim swatch As New Rectangle(HSVSpaceBox.Right + 6, m_bounds.Top, m_bounds.Right - HSVSpaceBox.Right - 6, ModeSize)
      If swatch.Width > 4 Then
        Dim half As New Rectangle(swatch.X, swatch.Y, swatch.Width \ 2, swatch.Height)
        Using b0 As New SolidBrush(m_original), b1 As New SolidBrush(m_colour)
          G.FillRectangle(b0, half)
          G.FillRectangle(b1, Rectangle.FromLTRB(half.Right, swatch.Top, swatch.Right, swatch.Bottom))
        End Using
        G.DrawRectangle(Pens.Black, swatch)
      End If

      ' Cube rebuilds from the current bounds and channels here if an edit dropped it.
      Cube.RenderAll(G)

      For i As Integer = 0 To ChannelCount - 1
        RenderChannel(G, i)
      Next
      G.Restore(state)
    End Sub
    Private Shared Sub RenderModeBox(ByVal G As Graphics, ByVal box As Rectangle, ByVal fill As Color, ByVal active As Boolean)
      Using brush As New SolidBrush(fill)
        G.FillRectangle(brush, box)
      End Using
      G.DrawRectangle(If(active, Pens.Black, Pens.Gray), box)
      If active Then G.DrawRectangle(Pens.White, Rectangle.Inflate(box, -1, -1))
    End Sub
    Private Sub RenderChannel(ByVal G As Graphics, ByVal index As Integer)
      Dim box As Rectangle = ChannelBox(index)
      If box.Width < 4 Then Return
      ' The gradient runs from this channel at 0 to this channel at 1, with the other channels
      ' kept. The bar therefore shows the colours that dragging this row would produce.
      Dim c0 As Point4d = m_channels
      Dim c1 As Point4d = m_channels
      Select Case index
        Case 0
          c0.X = 0 : c1.X = 1
        Case 1
          c0.Y = 0 : c1.Y = 1
        Case 2
          c0.Z = 0 : c1.Z = 1
        Case Else
          c0.W = 0 : c1.W = 1
      End Select
      Dim fill As Rectangle = Rectangle.Inflate(box, 0, -1)
      Using brush As New LinearGradientBrush(fill, ToColour(c0, m_space), ToColour(c1, m_space), LinearGradientMode.Horizontal)
        If m_space = GH_ColourSpace.HSV AndAlso index = 0 Then
          ' Hue runs around the colour wheel, not straight from one end to the other.
          Dim blend As New ColorBlend(7)
          ' Seven stops at hue 0, 1/6 ... 1 make the bar pass through every hue. A plain two-stop
          ' gradient would run from red to nearly the same red, because hue 0 and the capped
          ' 0.9999 are almost equal.
          For k As Integer = 0 To 6
            Dim ck As Point4d = m_channels
            ck.X = k / 6.0
            blend.Colors(k) = ToColour(ck, m_space)
            blend.Positions(k) = Convert.ToSingle(k / 6.0)
          Next
          brush.InterpolationColors = blend
        End If
        G.FillRectangle(brush, fill)
      End Using
      G.DrawRectangle(Pens.Black, fill)
      ' The grip sits at the value's fraction of the bar, so 0.25 on a 200-wide bar is 50 pixels
      ' from its left edge.
      Dim x As Integer = fill.Left + Convert.ToInt32(ChannelValue(index) * fill.Width)
      Dim grip As New Rectangle(x - 2, box.Top, 4, box.Height)
      G.FillRectangle(Brushes.White, grip)
      G.DrawRectangle(Pens.Black, grip)
      Using format As New StringFormat With {.Alignment = StringAlignment.Near, .LineAlignment = StringAlignment.Center}
        ' The label reads, for example, "R 128" in RGB or "H 0.500" in HSV.
        G.DrawString(ChannelName(index) & " " & ChannelText(index), Font, Brushes.Black, New RectangleF(fill.Left + 3, fill.Top, fill.Width, fill.Height), format)
      End Using
    End Sub
#End Region

#Region "Mouse"
    Private Function ChannelAt(ByVal pt As PointF) As Integer
      For i As Integer = 0 To ChannelCount - 1
        ' The first row containing the point wins. -1 means the point is outside every visible
        ' row.
        If ChannelBox(i).Contains(GH_Convert.ToPoint(pt)) Then Return i
      Next
      Return -1
    End Function
    Private Sub DragTo(ByVal pt As PointF, ByVal intermediate As Boolean)
      Select Case m_drag
        Case 0 To 3
          Dim box As Rectangle = ChannelBox(m_drag)
          ' The x position maps to a fraction of the row width; x 110 over a row at 10 that is 200
          ' wide gives 0.5. Math.Max keeps an empty row from dividing by zero.
          AssignChannel(m_drag, (pt.X - box.Left) / Math.Max(1, box.Width), intermediate)
        Case 4
          ' The slice and the rail return a whole set of channels from the cube, so all four
          ' channel values are replaced.
          AssignChannels(Cube.ColorAtSlice(pt), intermediate)
        Case 5
          AssignChannels(Cube.ColorAtRail(pt), intermediate)
        Case 6
          ' Sample the screen pixel under the cursor.
          Using bmp As New Bitmap(1, 1)
            Using g As Graphics = Graphics.FromImage(bmp)
              ' The pixel is read at Cursor.Position, in screen coordinates, so pt plays no part
              ' in sampling.
              g.CopyFromScreen(Cursor.Position, Point.Empty, New Size(1, 1))
            End Using
            Dim c As Color = bmp.GetPixel(0, 0)
            ' The sampled pixel's alpha is replaced by the current alpha, so sampling changes only
            ' the colour channels.
            AssignChannels(ToChannels(Color.FromArgb(m_colour.A, c), m_space), intermediate)
          End Using
      End Select
    End Sub

    Public Function MouseDown(ByVal e As MouseEventArgs, ByVal pt As PointF) As Boolean
      ' Every press starts fresh, so an unfinished earlier drag cannot carry on.
      m_drag = -1
      If e.Button <> MouseButtons.Left Then Return False
      Dim ipt As Point = GH_Convert.ToPoint(pt)
      Dim channel As Integer = ChannelAt(pt)
      ' Hit tests run in a fixed order: channel rows, the cube grip, the slice, then the sample
      ' box. Where the grip overlaps the slice, the grip wins.
      If channel >= 0 Then
        m_drag = channel
      ElseIf Cube.Grip.Contains(ipt) Then
        m_drag = 5
      ElseIf Cube.Slice.Contains(ipt) Then
        m_drag = 4
      ElseIf SRCSpaceBox.Contains(ipt) Then
        m_drag = 6
        ' A press on the sample box does not sample. Sampling starts with MouseMove and ends with
        ' a final sample in MouseUp.
        Return True
      Else
        Return False
      End If
      ' The first drag step is applied on press, so a click without movement still sets the value.
      DragTo(pt, True)
      Return True
    End Function
    Public Function MouseMove(ByVal e As MouseEventArgs, ByVal pt As PointF) As Boolean
      If m_drag < 0 Then Return False
      DragTo(pt, True)
      Return True
    End Function
    Public Function MouseUp(ByVal e As MouseEventArgs, ByVal pt As PointF) As Boolean
      If m_drag < 0 Then Return False
      ' On release a screen sample takes one last, final reading. Other drags repeat the current
      ' colour with intermediate False, so listeners can tell the drag has ended.
      If m_drag = 6 Then
        DragTo(pt, False)
      Else
        RaiseEvent ColorChanged(Me, New GH_ColourPickerEventArgs(Me, m_colour, m_original, False))
      End If
      m_drag = -1
      Return True
    End Function
    Public Function MouseClick(ByVal e As MouseEventArgs, ByVal pt As PointF) As Boolean
      If e.Button <> MouseButtons.Left Then Return False
      Dim ipt As Point = GH_Convert.ToPoint(pt)
      ' The space boxes switch through the ColourSpace property, so the colour is re-expressed and
      ' no ColorChanged is raised. The sample box is not handled here.
      If RGBSpaceBox.Contains(ipt) Then
        ColourSpace = GH_ColourSpace.RGB
        Return True
      End If
      If HSVSpaceBox.Contains(ipt) Then
        ColourSpace = GH_ColourSpace.HSV
        Return True
      End If
      Return False
    End Function
    ''' <summary>
    ''' Double clicking a channel opens a text box for its value.
    ''' </summary>
    Public Function MouseDoubleClick(ByVal e As MouseEventArgs, ByVal pt As PointF, ByVal owner As Control, ByVal transform As Matrix) As Boolean
      Dim channel As Integer = ChannelAt(pt)
      If channel < 0 OrElse owner Is Nothing Then Return False
      ' The text box covers the channel row and starts with the row's current text. A missing
      ' transform is replaced by an identity matrix.
      m_input = New ChannelInput(Me, channel)
      m_input.Font = Font
      m_input.Bounds = ChannelBox(channel)
      m_input.ShowTextInputBox(owner, ChannelText(channel), True, True, If(transform, New Matrix()))
      Return True
    End Function

    Private Class ChannelInput
      Inherits GH_TextBoxInputBase
      Private ReadOnly m_picker As GH_ColourPickerBase
      Private ReadOnly m_channel As Integer
      Public Sub New(ByVal picker As GH_ColourPickerBase, ByVal channel As Integer)
        m_picker = picker
        m_channel = channel
      End Sub
      Protected Overrides Sub HandleTextInputAccepted(ByVal text As String)
        ' Accepted text takes the same path as typed values: parsed, scaled, clamped and raised as
        ' a final change.
        m_picker.AssignChannelText(m_channel, text)
      End Sub
    End Class
#End Region
  End Class
End Namespace
