Imports System.Globalization

Namespace GH_IO.Types

  ''' <summary>A four-dimensional (weighted) point of doubles, as stored in an archive.</summary>
  Public Structure GH_Point4D
    ''' <summary>
    ''' x, y and z are the position and w is the weight.
    ''' </summary>
    Public x As Double
    Public y As Double
    Public z As Double
    Public w As Double

    Public Sub New(x As Double, y As Double, z As Double, w As Double)
      Me.x = x
      Me.y = y
      Me.z = z
      Me.w = w
    End Sub

    Public Overrides Function ToString() As String
      ' Doubled braces print literal braces, and the invariant culture keeps a dot as the decimal
      ' separator in every locale, so (1.5, 2, 0, 1) prints as {1.5, 2, 0, 1}.
      Return String.Format(CultureInfo.InvariantCulture, "{{{0}, {1}, {2}, {3}}}", x, y, z, w)
    End Function
  End Structure

End Namespace
