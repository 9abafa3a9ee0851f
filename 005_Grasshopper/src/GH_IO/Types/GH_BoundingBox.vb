Namespace GH_IO.Types

  ''' <summary>A world-aligned box between Min and Max, as stored in an archive.</summary>
  Public Structure GH_BoundingBox
    Public Min As GH_Point3D
    Public Max As GH_Point3D

    Public Sub New(Min As GH_Point3D, Max As GH_Point3D)
      Me.Min = Min
      Me.Max = Max
    End Sub

    Public Sub New(x0 As Double, y0 As Double, z0 As Double, x1 As Double, y1 As Double, z1 As Double)
      Me.Min = New GH_Point3D(x0, y0, z0)
      Me.Max = New GH_Point3D(x1, y1, z1)
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("{0} - {1}", Min, Max)
    End Function
  End Structure

End Namespace
