Namespace GH_IO.Types

  ''' <summary>A two-dimensional domain made of a u and a v interval, as stored in an archive.</summary>
  Public Structure GH_Interval2D
    Public u As GH_Interval1D
    Public v As GH_Interval1D

    Public Sub New(u As GH_Interval1D, v As GH_Interval1D)
      Me.u = u
      Me.v = v
    End Sub

    Public Sub New(u0 As Double, u1 As Double, v0 As Double, v1 As Double)
      Me.u = New GH_Interval1D(u0, u1)
      Me.v = New GH_Interval1D(v0, v1)
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("{{{0}, {1}}}", u, v)
    End Function
  End Structure

End Namespace
