Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Geometry.SpatialTrees
  ''' <summary>
  ''' Only shared members; each method reports a point type as x, y, z for a 3D spatial tree.
  ''' </summary>
  Public NotInheritable Class TreeDelegates

    ''' <summary>
    ''' The private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

#Region "Coordinates3d"

    ''' <summary>
    ''' Small P.o.D-class to specify the coordinate extraction method of a 
    ''' Rhino Point-class.
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="z"></param>
    ''' <remarks></remarks>
    Public Shared Sub PointCoordinates(ByVal pt As Rhino.Geometry.Point, ByRef x As Double, ByRef y As Double, ByRef z As Double)
      ' pt is a class here, so its coordinates come from Location.
      x = pt.Location.X
      y = pt.Location.Y
      z = pt.Location.Z
    End Sub

    ''' <summary>
    ''' Small P.o.D-class to specify the coordinate extraction method of a 
    ''' Rhino Point3d-structure.
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="z"></param>
    ''' <remarks></remarks>
    Public Shared Sub Point3dCoordinates(ByVal pt As Point3d, ByRef x As Double, ByRef y As Double, ByRef z As Double)
      x = pt.X
      y = pt.Y
      z = pt.Z
    End Sub

    ''' <summary>
    ''' Small P.o.D-class to specify the coordinate extraction method of a 
    ''' Rhino Point2d-structure.
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="z"></param>
    ''' <remarks></remarks>
    Public Shared Sub Point2dCoordinates(ByVal pt As Point2d, ByRef x As Double, ByRef y As Double, ByRef z As Double)
      x = pt.X
      y = pt.Y
      ' Two-dimensional points are reported with z = 0, placing them in the z = 0 plane of the
      ' tree.
      z = 0.0R
    End Sub

    ''' <summary>
    ''' Small P.o.D-class to specify the coordinate extraction method of a 
    ''' Rhino Point3f-structure.
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="z"></param>
    ''' <remarks></remarks>
    Public Shared Sub Point3fCoordinates(ByVal pt As Point3d, ByRef x As Double, ByRef y As Double, ByRef z As Double)
      x = pt.X
      y = pt.Y
      z = pt.Z
    End Sub

    ''' <summary>
    ''' Small P.o.D-class to specify the coordinate extraction method of a 
    ''' Rhino Point2f-structure.
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="z"></param>
    ''' <remarks></remarks>
    Public Shared Sub Point2fCoordinates(ByVal pt As Point2d, ByRef x As Double, ByRef y As Double, ByRef z As Double)
      x = pt.X
      y = pt.Y
      z = 0.0R
    End Sub

    ''' <summary>
    ''' Small P.o.D-class to specify the coordinate extraction method of a 
    ''' Node3-class.
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="z"></param>
    ''' <remarks></remarks>
    Public Shared Sub Node3Coordinates(ByVal pt As Node3, ByRef x As Double, ByRef y As Double, ByRef z As Double)
      ' Node3 exposes lowercase x, y and z members, which are copied directly.
      x = pt.x
      y = pt.y
      z = pt.z
    End Sub

    ''' <summary>
    ''' Small P.o.D-class to specify the coordinate extraction methods of a Node2-class.
    ''' </summary>
    ''' <param name="pt"></param>
    ''' <param name="x"></param>
    ''' <param name="y"></param>
    ''' <param name="z"></param>
    ''' <remarks></remarks>
    Public Shared Sub Node2Coordinates(ByVal pt As Node2, ByRef x As Double, ByRef y As Double, ByRef z As Double)
      x = pt.x
      y = pt.y
      ' Like the other 2D variants, z is always 0.
      z = 0.0R
    End Sub

#End Region

  End Class
End Namespace
