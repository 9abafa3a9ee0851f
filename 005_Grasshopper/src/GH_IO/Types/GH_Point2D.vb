Imports System.Globalization

Namespace GH_IO.Types

  ''' <summary>A two-dimensional point of doubles, as stored in an archive.</summary>
  Public Structure GH_Point2D
    Public x As Double
    Public y As Double

    Public Sub New(x As Double, y As Double)
      Me.x = x
      Me.y = y
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format(CultureInfo.InvariantCulture, "{{{0}, {1}}}", x, y)
    End Function
  End Structure

End Namespace
