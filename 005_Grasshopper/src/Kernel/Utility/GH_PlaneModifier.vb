' Builds a new plane frame by swapping in one given axis and deriving the other two with cross
' products, so the three axes stay perpendicular and right-handed. If a derived axis points
' against the old one, it is flipped along with the third axis, which keeps the new frame close to
' the old orientation. The origin is not changed.
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Utility
  Public MustInherit Class GH_PlaneModifier

    ''' <summary>
    ''' The constructor is private, so the class can't be created or subclassed from outside and is
    ''' used only through its shared functions.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' For example, WorldXY with x_axis (1,1,0) gives ya (-1,1,0) and za (0,0,2). After unitizing,
    ''' Y becomes (-0.707,0.707,0) and Z stays world Z.
    ''' </summary>
    Public Shared Function Set_X(P As Plane, x_axis As Vector3d) As Plane
      ' Replace X component of plane with given x_axis vector.
      Dim ya As Vector3d = Vector3d.CrossProduct(P.ZAxis, x_axis)
      Dim za As Vector3d = Vector3d.CrossProduct(x_axis, ya)

      x_axis.Unitize()
      ya.Unitize()
      za.Unitize()

      ' Flipping both Y and Z together keeps X × Y = Z, so the frame stays right-handed.
      If P.YAxis.IsParallelTo(ya, Math.PI / 2) < 0 Then
        P.XAxis = x_axis
        P.YAxis = -ya
        P.ZAxis = -za
      Else
        P.XAxis = x_axis
        P.YAxis = ya
        P.ZAxis = za
      End If

      Return P
    End Function

    Public Shared Function Set_Y(P As Plane, y_axis As Vector3d) As Plane
      ' Replace Y component of plane with given y_axis vector
      Dim xa As Vector3d = Vector3d.CrossProduct(y_axis, P.ZAxis)
      Dim za As Vector3d = Vector3d.CrossProduct(xa, y_axis)

      xa.Unitize()
      y_axis.Unitize()
      za.Unitize()

      ' When the new X faces against the old X, X and Z are negated together, which keeps the
      ' frame right-handed.
      If P.XAxis.IsParallelTo(xa, Math.PI / 2) < 0 Then
        P.XAxis = -xa
        P.YAxis = y_axis
        P.ZAxis = -za
      Else
        P.XAxis = xa
        P.YAxis = y_axis
        P.ZAxis = za
      End If

      Return P
    End Function

    Public Shared Function Set_Z(P As Plane, z_axis As Vector3d) As Plane
      ' Replace Z component of plane with given z_axis vector
      Dim xa As Vector3d = Vector3d.CrossProduct(P.YAxis, z_axis)
      Dim ya As Vector3d = Vector3d.CrossProduct(z_axis, xa)

      xa.Unitize()
      ya.Unitize()
      z_axis.Unitize()

      ' The check uses the old X axis, and X and Y are flipped as a pair.
      If P.XAxis.IsParallelTo(xa, Math.PI / 2) < 0 Then
        P.XAxis = -xa
        P.YAxis = -ya
        P.ZAxis = z_axis
      Else
        P.XAxis = xa
        P.YAxis = ya
        P.ZAxis = z_axis
      End If

      Return P
    End Function
  End Class
End Namespace
