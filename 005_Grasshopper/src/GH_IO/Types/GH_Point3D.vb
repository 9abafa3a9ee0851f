Imports System.Globalization

Namespace GH_IO.Types

  ''' <summary>A three-dimensional point of doubles, as stored in an archive.</summary>
  Public Structure GH_Point3D
    Public x As Double
    Public y As Double
    Public z As Double

    Public Sub New(x As Double, y As Double, z As Double)
      Me.x = x
      Me.y = y
      Me.z = z
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format(CultureInfo.InvariantCulture, "{{{0}, {1}, {2}}}", x, y, z)
    End Function
  End Structure

End Namespace
