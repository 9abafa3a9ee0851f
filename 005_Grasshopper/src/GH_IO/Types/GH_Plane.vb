Namespace GH_IO.Types

  ''' <summary>
  ''' A plane given by its origin and its x and y axes, as stored in an archive. The z axis is not
  ''' stored; readers derive it from the other two.
  ''' </summary>
  Public Structure GH_Plane
    Public Origin As GH_Point3D
    Public XAxis As GH_Point3D
    Public YAxis As GH_Point3D

    Public Sub New(Origin As GH_Point3D, XAxis As GH_Point3D, YAxis As GH_Point3D)
      Me.Origin = Origin
      Me.XAxis = XAxis
      Me.YAxis = YAxis
    End Sub

    Public Sub New(Ox As Double, Oy As Double, Oz As Double,
                   Xx As Double, Xy As Double, Xz As Double,
                   Yx As Double, Yy As Double, Yz As Double)
      Me.Origin = New GH_Point3D(Ox, Oy, Oz)
      Me.XAxis = New GH_Point3D(Xx, Xy, Xz)
      Me.YAxis = New GH_Point3D(Yx, Yy, Yz)
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("O{0} X{1} Y{2}", Origin, XAxis, YAxis)
    End Function
  End Structure

End Namespace
