' Generates a one-dimensional noise curve by summing up to six octaves of cubic-interpolated
' lattice noise sampled from GH_NoiseTable. Six grips edit the parameters: a centre grip, a
' horizontal pair for frequency, a vertical pair for amplitude, and a vertical decay handle at x
' 0.9. Internal_GripChanged keeps each pair mirrored about the centre and then calls
' UpdateEquation. UpdateEquation reads the parameters back from grips 0, 2, 4 and 5.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.BehaviorEngine
Imports Grasshopper.Kernel.Types
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Graphs

  Public Class GH_PerlinGraph
    Inherits GH_AbstractGraph

    ''' <summary>
    ''' Frequency here is the horizontal lattice spacing, so a smaller value gives faster variation.
    ''' Decay is the amplitude multiplier applied per octave.
    ''' </summary>
    Protected x_offset As Double = 0.5
    Protected y_offset As Double = 0.5
    Protected frequency As Double = 0.1
    Protected amplitude As Double = 0.3
    Protected decay As Double = 0.3

    Public Sub New()
      MyBase.New("Perlin", "Perlin noise distribution")
    End Sub

    Protected Overloads Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Dim v As New GH_PerlinGraph()
      v.x_offset = x_offset
      v.y_offset = y_offset
      v.frequency = frequency
      v.amplitude = amplitude
      v.decay = decay
      Return v
    End Function

    ''' <summary>
    ''' The input is shifted by x_offset and divided by the spacing, with a zero spacing replaced by
    ''' 0.001 to avoid division by zero. Each octave adds Smooth(t)*amp, stretches t by 1.7, offsets
    ''' it by 5 and multiplies amp by decay. The loop stops early once amp reaches 0. Example:
    ''' amplitude 0.3 with decay 0.3 weights the octaves 0.3, 0.09, 0.027, and so on.
    ''' </summary>
    Public Overrides Function ValueAt(ByVal t As Double) As Double

      t -= x_offset

      Dim freq = frequency
      If freq = 0.0 Then
        freq = 0.001
      End If

      t *= 1 / freq

      Dim y = y_offset
      Dim amp = amplitude

      For i = 0 To 5
        If amp = 0.0 Then Exit For
        y += Smooth(t) * amp
        t *= 1.7
        t += 5
        amp *= decay
      Next

      Return y
    End Function
    ''' <summary>
    ''' Takes the four lattice samples around floor(x) and interpolates them at the fractional part,
    ''' which lies in [0,1).
    ''' </summary>
    Protected Function Smooth(ByVal x As Double) As Double
      Dim xf As Integer = Convert.ToInt32(Math.Floor(x))
      Dim v0 As Double = Noise(xf - 1)
      Dim v1 As Double = Noise(xf)
      Dim v2 As Double = Noise(xf + 1)
      Dim v3 As Double = Noise(xf + 2)
      Return Interpolate(v0, v1, v2, v3, x - xf)
    End Function
    ''' <summary>
    ''' Each lattice sample is lowered by 0.5 before use.
    ''' </summary>
    Protected Function Noise(ByVal i As Integer) As Double
      Return GH_NoiseTable.Sample(i) - 0.5
    End Function
    ''' <summary>
    ''' A cubic that equals v1 at a=0 and v2 at a=1, since p+q+r+s collapses to v2. The outer
    ''' samples v0 and v3 only shape the slope between those two points.
    ''' </summary>
    Protected Function Interpolate(ByVal v0 As Double, ByVal v1 As Double, ByVal v2 As Double, ByVal v3 As Double, ByVal a As Double) As Double
      Dim p As Double = (v3 - v2) - (v0 - v1)
      Dim q As Double = (v0 - v1) - p
      Dim r As Double = (v2 - v0)
      Dim s As Double = v1

      Return p * Math.Pow(a, 3.0) + q * Math.Pow(a, 2.0) + r * a + s
    End Function

    ''' <summary>
    ''' The grip order is fixed, because Internal_GripChanged and UpdateEquation address the grips
    ''' by index 0 to 5.
    ''' </summary>
    Protected Overrides Sub CreateGrips()

      ClearGrips()

      AddGrip(New GH_GraphGrip(x_offset, y_offset))
      AddGrip(New GH_GraphGrip(x_offset + frequency, y_offset, GH_GripConstraint.horizontal))
      AddGrip(New GH_GraphGrip(x_offset - frequency, y_offset, GH_GripConstraint.horizontal))
      AddGrip(New GH_GraphGrip(x_offset, y_offset + amplitude, GH_GripConstraint.vertical))
      AddGrip(New GH_GraphGrip(x_offset, y_offset - amplitude, GH_GripConstraint.vertical))
      AddGrip(New GH_GraphGrip(0.9, decay, GH_GripConstraint.vertical))

    End Sub
    ''' <summary>
    ''' The distances to grips 2 and 4 are taken as absolute values, so frequency and amplitude
    ''' never become negative, whichever side a handle is dragged to.
    ''' </summary>
    Protected Overrides Sub UpdateEquation()
      x_offset = Grips(0).X
      y_offset = Grips(0).Y
      frequency = Math.Abs(Grips(0).X - Grips(2).X)
      amplitude = Math.Abs(Grips(0).Y - Grips(4).Y)
      decay = Grips(5).Y
    End Sub

    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        Return True
      End Get
    End Property

    ''' <summary>
    ''' Moving the centre grip carries all four handles along, using the frequency and amplitude
    ''' that are still stored before UpdateEquation runs. Moving one handle mirrors its partner
    ''' about the centre. The decay grip has no partner.
    ''' </summary>
    Protected Overrides Sub Internal_GripChanged(ByVal grip As GH_GraphGrip, ByVal bIntermediate As Boolean)

      ' The dragged grip is clamped to the unit square before any partner is positioned from it.
      grip.LimitToUnitDomain(True, True)

      Select Case grip.Index
        Case 0
          Grips(1).X = grip.X + frequency : Grips(1).Y = grip.Y
          Grips(2).X = grip.X - frequency : Grips(2).Y = grip.Y
          Grips(3).X = grip.X : Grips(3).Y = grip.Y + amplitude
          Grips(4).X = grip.X : Grips(4).Y = grip.Y - amplitude
        Case 1
          Grips(2).X = Grips(0).X + (Grips(0).X - Grips(1).X)
        Case 2
          Grips(1).X = Grips(0).X - (Grips(2).X - Grips(0).X)
        Case 3
          Grips(4).Y = Grips(0).Y - (Grips(3).Y - Grips(0).Y)
        Case 4
          Grips(3).Y = Grips(0).Y + (Grips(0).Y - Grips(4).Y)
      End Select

      UpdateEquation()
    End Sub

    Public Overrides ReadOnly Property GraphTypeID() As Guid
      Get
        Return New Guid("{3507A8F5-041D-4e91-94D1-2C309EFC6450}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Perlin_16x16
      End Get
    End Property
    Public Overloads Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("x_offset", x_offset)
      writer.SetDouble("y_offset", y_offset)
      writer.SetDouble("frequency", frequency)
      writer.SetDouble("amplitude", amplitude)
      writer.SetDouble("decay", decay)
      Return True
    End Function
    Public Overloads Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      ClearGrips()

      x_offset = reader.GetDouble("x_offset")
      y_offset = reader.GetDouble("y_offset")
      frequency = reader.GetDouble("frequency")
      amplitude = reader.GetDouble("amplitude")
      decay = reader.GetDouble("decay")

      CreateGrips()
      Return True
    End Function

  End Class

End Namespace
