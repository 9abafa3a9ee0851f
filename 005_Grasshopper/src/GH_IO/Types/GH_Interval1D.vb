Imports System.Globalization

Namespace GH_IO.Types

  ''' <summary>A numeric domain from a to b, as stored in an archive.</summary>
  Public Structure GH_Interval1D
    Public a As Double
    Public b As Double

    Public Sub New(a As Double, b As Double)
      Me.a = a
      Me.b = b
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format(CultureInfo.InvariantCulture, "{{{0} To {1}}}", a, b)
    End Function
  End Structure

End Namespace
