' Holds a half-period cosine wave defined by two points and serialises it through GH_IO. The wave
' has its minimum at (X0,Y0) and its maximum at (X1,Y1). The point fields are public, so
' SetEquationFromGrips must run after they change for ValueAt to reflect them. Read performs that
' call itself.
Imports System.Windows.Forms
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.BehaviorEngine
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Graphs


  Public Class GH_SineEquation
    Implements GH_IO.GH_ISerializable

    Public amplitude, frequency, offset, shift As Double
    Public X0 As Double = 0.0
    Public Y0 As Double = 0.0
    Public X1 As Double = 1.0
    Public Y1 As Double = 1.0

    Public Sub New()
      SetEquationFromGrips()
    End Sub
    Public Function ValueAt(ByVal t As Double) As Double

      ' A zero horizontal span leaves the frequency undefined, so the midline value is returned
      ' for every t.
      If Double.IsNaN(frequency) Then
        Return offset
      End If

      Return amplitude * -Math.Cos((frequency) * (t - shift)) + offset

    End Function

    ''' <summary>
    ''' At t=X0 the cosine term gives offset - amplitude = Y0, and at t=X1 the phase reaches π,
    ''' giving offset + amplitude = Y1. Example with the defaults (0,0) and (1,1): offset 0.5,
    ''' amplitude 0.5, frequency π, and t=0.5 gives 0.5.
    ''' </summary>
    Public Sub SetEquationFromGrips()

      Dim dx = X1 - X0
      Dim dy = Y1 - Y0

      offset = 0.5 * (Y0 + Y1)
      amplitude = 0.5 * dy
      shift = X0

      If dx = 0.0 Then
        frequency = Double.NaN
        Return
      End If

      frequency = System.Math.PI / dx
    End Sub

    ''' <summary>
    ''' The two points are stored as indexed px and py entries 0 and 1. The derived coefficients are
    ''' not written and are rebuilt on Read.
    ''' </summary>
    Public Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean Implements GH_IO.GH_ISerializable.Write
      writer.SetDouble("px", 0, X0)
      writer.SetDouble("py", 0, Y0)
      writer.SetDouble("px", 1, X1)
      writer.SetDouble("py", 1, Y1)
      Return True
    End Function

    Public Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean Implements GH_IO.GH_ISerializable.Read
      X0 = reader.GetDouble("px", 0)
      Y0 = reader.GetDouble("py", 0)
      X1 = reader.GetDouble("px", 1)
      Y1 = reader.GetDouble("py", 1)

      SetEquationFromGrips()
      Return True
    End Function
  End Class

End Namespace
