' Describes a half-period cosine curve from grip (X0,Y0) to grip (X1,Y1). SetEquationFromGrips
' derives amplitude, frequency, offset and shift from the grips, so it must be rerun whenever a
' grip changes, as New and Read do.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Parameters
Imports GH_IO
Imports GH_IO.Serialization
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace Grasshopper.Kernel.Graphs

  Public Class EH_SineEquation
    Implements GH_ISerializable

#Region " Special "
    Public amplitude As Double
    Public frequency As Double
    Public offset As Double
    Public shift As Double
    Public X0 As Double = 0.0
    Public Y0 As Double = 0.0
    Public X1 As Double = 1.0
    Public Y1 As Double = 1.0

    Public Sub New()
      SetEquationFromGrips()
    End Sub
#End Region

#Region " Operators "

    Public Function ValueAt(ByVal t As Double) As Double
      ' Frequency is NaN only when both grips share an X, and the curve then stays flat at the
      ' grips' mean height.
      If (Double.IsNaN(frequency)) Then Return offset
      ' Grips (0,0) and (1,1) give amplitude 0.5 and offset 0.5, so t=0 yields 0, t=0.5 yields 0.5
      ' and t=1 yields 1.
      Return amplitude * -Math.Cos(frequency * (t - shift)) + offset
    End Function
#End Region

#Region " Special functions "
    Public Sub SetEquationFromGrips()
      Dim dx As Double = X1 - X0
      Dim dy As Double = Y1 - Y0
      offset = 0.5 * (Y0 + Y1)
      amplitude = 0.5 * dy
      shift = X0
      If (dx = 0.0) Then
        frequency = Double.NaN
      Else
        ' A half period spans dx, so the curve climbs or falls steadily between the grips.
        frequency = Math.PI / dx
      End If
    End Sub
#End Region

#Region "Serialization"
    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      ' The two grips share the keys px and py and differ only by index, and Read uses the same
      ' pairs.
      writer.SetDouble("px", 0, X0)
      writer.SetDouble("py", 0, Y0)
      writer.SetDouble("px", 1, X1)
      writer.SetDouble("py", 1, Y1)
      Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      X0 = reader.GetDouble("px", 0)
      Y0 = reader.GetDouble("py", 0)
      X1 = reader.GetDouble("px", 1)
      Y1 = reader.GetDouble("py", 1)
      SetEquationFromGrips()
      Return True
    End Function
#End Region

  End Class
End Namespace
