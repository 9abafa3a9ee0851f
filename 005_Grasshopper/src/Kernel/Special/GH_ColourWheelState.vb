Imports GH_IO.Serialization
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Style and grips of a colour wheel. The base grips A to D hold hues in degrees; their min and
  ''' max grips hold the hue spread around the base in degrees; SatMin/SatMax and LumMin/LumMax hold
  ''' saturation and luminance bounds from 0 to 1.
  ''' </summary>
  Public Class GH_ColourWheelState
    Private ReadOnly m_grips(GH_ColourWheelGrip.HighestIndex) As Double
    Private m_style As GH_ColourWheelStyle
    Private m_wheel As Circle = New Circle(100.0)
    Private m_drag As GH_ColourWheelGrip = GH_ColourWheelGrip.NoGrip

    Public Sub New()
      SetDefault(GH_ColourWheelStyle.Triad)
    End Sub

    Public Sub SetDefault(style As GH_ColourWheelStyle)
      m_style = style
      For i As Integer = 0 To 3
        m_grips(GH_ColourWheelGrip.A + 3 * i) = 0.0
        m_grips(GH_ColourWheelGrip.Amin + 3 * i) = -15.0
        m_grips(GH_ColourWheelGrip.Amax + 3 * i) = 15.0
      Next
      m_grips(GH_ColourWheelGrip.SatMin) = 0.5
      m_grips(GH_ColourWheelGrip.SatMax) = 1.0
      m_grips(GH_ColourWheelGrip.LumMin) = 0.35
      m_grips(GH_ColourWheelGrip.LumMax) = 0.65
      ' A goes last: in the harmony styles it places the other base hues.
      SetGrip(GH_ColourWheelGrip.D, 270.0)
      SetGrip(GH_ColourWheelGrip.C, 180.0)
      SetGrip(GH_ColourWheelGrip.B, 90.0)
      SetGrip(GH_ColourWheelGrip.A, 0.0)
    End Sub

    Public Property Style As GH_ColourWheelStyle
      Get
        Return m_style
      End Get
      Set(value As GH_ColourWheelStyle)
        m_style = value
      End Set
    End Property

    ''' <summary>Number of base colours: the tens digit of the style.</summary>
    Public ReadOnly Property BaseCount As Integer
      Get
        Return CInt(m_style) \ 10
      End Get
    End Property

    Public Property Wheel As Circle
      Get
        Return m_wheel
      End Get
      Set(value As Circle)
        m_wheel = value
      End Set
    End Property

    Public ReadOnly Property Dragging As Boolean
      Get
        Return m_drag <> GH_ColourWheelGrip.NoGrip
      End Get
    End Property

    Public Function GetGrip(grip As GH_ColourWheelGrip) As Double
      If grip = GH_ColourWheelGrip.NoGrip Then Return 0.0
      Return m_grips(grip)
    End Function

    ''' <summary>
    ''' Sets a grip and applies the style: hues wrap to [0, 360), spreads and bounds are clamped,
    ''' and in the harmony styles (Complementary, Triad, Tetrad) the other base hues follow A at
    ''' equal angles.
    ''' </summary>
    Public Sub SetGrip(grip As GH_ColourWheelGrip, value As Double)
      Select Case grip
        Case GH_ColourWheelGrip.NoGrip
          Return
        Case GH_ColourWheelGrip.A, GH_ColourWheelGrip.B, GH_ColourWheelGrip.C, GH_ColourWheelGrip.D
          m_grips(grip) = WrapHue(value)
        Case GH_ColourWheelGrip.Amin, GH_ColourWheelGrip.Bmin, GH_ColourWheelGrip.Cmin, GH_ColourWheelGrip.Dmin
          m_grips(grip) = Math.Max(-180.0, Math.Min(0.0, value))
        Case GH_ColourWheelGrip.Amax, GH_ColourWheelGrip.Bmax, GH_ColourWheelGrip.Cmax, GH_ColourWheelGrip.Dmax
          m_grips(grip) = Math.Max(0.0, Math.Min(180.0, value))
        Case GH_ColourWheelGrip.SatMin, GH_ColourWheelGrip.LumMin
          m_grips(grip) = Math.Max(0.0, Math.Min(m_grips(grip + 1), value))
        Case GH_ColourWheelGrip.SatMax, GH_ColourWheelGrip.LumMax
          m_grips(grip) = Math.Min(1.0, Math.Max(m_grips(grip - 1), value))
      End Select

      Select Case m_style
        Case GH_ColourWheelStyle.Complementary, GH_ColourWheelStyle.Triad, GH_ColourWheelStyle.Tetrad
          Dim n = BaseCount
          Dim baseIndex = (CInt(grip) - 1) \ 3
          If grip > GH_ColourWheelGrip.Dmax OrElse baseIndex >= n Then Return
          Dim hue = m_grips(GH_ColourWheelGrip.A + 3 * baseIndex) - baseIndex * 360.0 / n
          For i As Integer = 0 To n - 1
            m_grips(GH_ColourWheelGrip.A + 3 * i) = WrapHue(hue + i * 360.0 / n)
            m_grips(GH_ColourWheelGrip.Amin + 3 * i) = m_grips(GH_ColourWheelGrip.Amin + 3 * baseIndex)
            m_grips(GH_ColourWheelGrip.Amax + 3 * i) = m_grips(GH_ColourWheelGrip.Amax + 3 * baseIndex)
          Next
      End Select
    End Sub

    Private Shared Function WrapHue(value As Double) As Double
      value = value Mod 360.0
      If value < 0 Then value += 360.0
      Return value
    End Function

    ''' <summary>
    ''' Builds count colours. Colours go round the base colours in turn; each takes a hue within
    ''' its base's spread, and a saturation and luminance within the bounds, drawn from a random
    ''' sequence started at seed, so the same seed gives the same palette.
    ''' </summary>
    Public Function CreatePalette(seed As Integer, count As Integer) As List(Of Color)
      Dim palette As New List(Of Color)
      If count <= 0 Then Return palette
      Dim rnd As New Random(seed)
      Dim n = Math.Max(1, BaseCount)
      For i As Integer = 0 To count - 1
        Dim b = i Mod n
        Dim lo = m_grips(GH_ColourWheelGrip.Amin + 3 * b)
        Dim hi = m_grips(GH_ColourWheelGrip.Amax + 3 * b)
        Dim hue = WrapHue(m_grips(GH_ColourWheelGrip.A + 3 * b) + lo + rnd.NextDouble() * (hi - lo))
        Dim sat = Lerp(GH_ColourWheelGrip.SatMin, rnd.NextDouble())
        Dim lum = Lerp(GH_ColourWheelGrip.LumMin, rnd.NextDouble())
        palette.Add(New Rhino.Display.ColorHSL(hue / 360.0, sat, lum))
      Next
      Return palette
    End Function

    Private Function Lerp(minGrip As GH_ColourWheelGrip, t As Double) As Double
      Return m_grips(minGrip) + t * (m_grips(minGrip + 1) - m_grips(minGrip))
    End Function

#Region "Grip dragging"
    ''' <summary>Canvas location of a hue grip: base grips at 0.6 of the radius, spread grips at 0.85.</summary>
    Private Function GripPoint(grip As GH_ColourWheelGrip) As PointF
      Dim index = CInt(grip) - 1
      Dim b = index \ 3
      Dim angle = m_grips(GH_ColourWheelGrip.A + 3 * b)
      Dim factor = 0.6
      If index Mod 3 <> 0 Then
        angle += m_grips(grip)
        factor = 0.85
      End If
      Dim rad = angle * Math.PI / 180.0
      Dim r = m_wheel.Radius * factor
      Return New PointF(CSng(m_wheel.Center.X + r * Math.Cos(rad)), CSng(m_wheel.Center.Y - r * Math.Sin(rad)))
    End Function

    Private Function GripAt(pt As PointF) As GH_ColourWheelGrip
      For i As Integer = GH_ColourWheelGrip.A To GH_ColourWheelGrip.Dmax
        If (i - 1) \ 3 >= BaseCount Then Exit For
        Dim g = GripPoint(CType(i, GH_ColourWheelGrip))
        Dim dx = g.X - pt.X, dy = g.Y - pt.Y
        If dx * dx + dy * dy <= 36.0F Then Return CType(i, GH_ColourWheelGrip)
      Next
      Return GH_ColourWheelGrip.NoGrip
    End Function

    Public Function BeginGripDrag(pt As PointF) As Boolean
      m_drag = GripAt(pt)
      Return Dragging
    End Function

    ''' <summary>Moves the dragged grip to the angle of pt; True when a grip value changed.</summary>
    Public Function ContinueGripDrag(pt As PointF) As Boolean
      If Not Dragging Then Return False
      Dim angle = Math.Atan2(m_wheel.Center.Y - pt.Y, pt.X - m_wheel.Center.X) * 180.0 / Math.PI
      Dim index = CInt(m_drag) - 1
      If index Mod 3 <> 0 Then
        angle -= m_grips(GH_ColourWheelGrip.A + 3 * (index \ 3))
        angle = WrapHue(angle + 180.0) - 180.0
      End If
      Dim before = CType(m_grips.Clone(), Double())
      SetGrip(m_drag, angle)
      For i As Integer = 0 To m_grips.Length - 1
        If before(i) <> m_grips(i) Then Return True
      Next
      Return False
    End Function

    Public Sub EndGripDrag()
      m_drag = GH_ColourWheelGrip.NoGrip
    End Sub
#End Region

    ''' <summary>Draws the hue ring and the grips of the active base colours, faded by opacity (0 to 1).</summary>
    Public Sub RenderWheel(graphics As Graphics, opacity As Double, selected As Boolean)
      Dim alpha = CInt(Math.Max(0.0, Math.Min(1.0, opacity)) * 255)
      If alpha <= 0 Then Return
      Dim r = CSng(m_wheel.Radius)
      Dim box As New RectangleF(CSng(m_wheel.Center.X) - r, CSng(m_wheel.Center.Y) - r, 2 * r, 2 * r)
      For a As Integer = 0 To 359 Step 5
        Using brush As New SolidBrush(Color.FromArgb(alpha, CType(New Rhino.Display.ColorHSL(a / 360.0, 1.0, 0.5), Color)))
          graphics.FillPie(brush, box.X, box.Y, box.Width, box.Height, -a - 5.0F, 5.5F)
        End Using
      Next
      Dim inner = box
      inner.Inflate(-0.3F * r, -0.3F * r)
      Using brush As New SolidBrush(Color.FromArgb(alpha, Color.White))
        graphics.FillEllipse(brush, inner)
      End Using
      Using pen As New Pen(Color.FromArgb(alpha, If(selected, Color.DarkGreen, Color.Black)), 1.0F)
        graphics.DrawEllipse(pen, box)
        For i As Integer = GH_ColourWheelGrip.A To GH_ColourWheelGrip.Dmax
          If (i - 1) \ 3 >= BaseCount Then Exit For
          Dim g = GripPoint(CType(i, GH_ColourWheelGrip))
          Dim size = If((i - 1) Mod 3 = 0, 5.0F, 3.0F)
          graphics.FillEllipse(Brushes.White, g.X - size, g.Y - size, 2 * size, 2 * size)
          graphics.DrawEllipse(pen, g.X - size, g.Y - size, 2 * size, 2 * size)
        Next
      End Using
    End Sub

    Public Sub Write(writer As GH_IWriter)
      writer.SetInt32("Style", CInt(m_style))
      For i As Integer = GH_ColourWheelGrip.LowestIndex To GH_ColourWheelGrip.HighestIndex
        writer.SetDouble("Grip", i, m_grips(i))
      Next
    End Sub

    ''' <summary>Items absent from the reader keep their current values.</summary>
    Public Sub Read(reader As GH_IReader)
      Dim style As Integer
      If reader.TryGetInt32("Style", style) Then m_style = CType(style, GH_ColourWheelStyle)
      For i As Integer = GH_ColourWheelGrip.LowestIndex To GH_ColourWheelGrip.HighestIndex
        Dim value As Double
        If reader.TryGetDouble("Grip", i, value) Then m_grips(i) = value
      Next
    End Sub
  End Class
End Namespace
