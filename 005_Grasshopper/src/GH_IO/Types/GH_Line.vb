Namespace GH_IO.Types

  ''' <summary>A line segment from A to B, as stored in an archive.</summary>
  Public Structure GH_Line
    Public A As GH_Point3D
    Public B As GH_Point3D

    Public Sub New(A As GH_Point3D, B As GH_Point3D)
      Me.A = A
      Me.B = B
    End Sub

    Public Sub New(Ax As Double, Ay As Double, Az As Double, Bx As Double, By As Double, Bz As Double)
      Me.A = New GH_Point3D(Ax, Ay, Az)
      Me.B = New GH_Point3D(Bx, By, Bz)
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("{0} - {1}", A, B)
    End Function
  End Structure

End Namespace
