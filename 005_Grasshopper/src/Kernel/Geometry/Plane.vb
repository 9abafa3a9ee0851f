' Represents a plane as an origin plus three axis vectors, with a conversion from RhinoCommon's
' plane. Two constructors build an orthonormal frame: one from a normal, one from two in-plane
' directions. The other constructors copy or assign the vectors as given, and the fields are
' public and mutable. Project turns points into (s, t) coordinates with dot products and can snap
' them onto the plane through PointAt. These coordinates are only true plane coordinates while the
' axes stay unit length and perpendicular.
Imports System.Collections.Generic
Imports GH_IO.Serialization
Imports Grasshopper.Kernel.Types
Imports Rhino.Display
Imports Rhino.Geometry
Imports Rhino
Imports System.Collections.Concurrent

Namespace Grasshopper.Kernel.Geometry


  Public Class Plane

    Public origin As Node3
    Public x_axis As Vec3
    Public y_axis As Vec3
    Public z_axis As Vec3

    Public Sub New()
      origin = New Node3()
      x_axis = Vec3.Unit_X
      y_axis = Vec3.Unit_Y
      z_axis = Vec3.Unit_Z
    End Sub
    Public Sub New(other As Plane)
      origin = other.origin.Duplicate()
      x_axis = other.x_axis.Duplicate()
      y_axis = other.y_axis.Duplicate()
      z_axis = other.z_axis.Duplicate()
    End Sub
    Public Sub New(nOrigin As Node3, nNormal As Vec3)
      origin = nOrigin.Duplicate()

      z_axis = nNormal.Duplicate()
      ' A zero-length normal falls back to +Z rather than unitizing a zero vector.
      If z_axis.LengthSquared() = 0.0 Then
        z_axis.Set(0.0, 0.0, 1.0)
      Else
        z_axis.Unitize()
      End If

      x_axis = z_axis.CreatePerpendicular()
      x_axis.Unitize()

      ' z × x completes a right-handed frame: with z = (0,0,1) and x = (1,0,0), y comes out as
      ' (0,1,0).
      y_axis = Vec3.CrossProduct(z_axis, x_axis)
      y_axis.Unitize()
    End Sub
    Public Sub New(nOrigin As Node3, nXAxis As Vec3, nYAxis As Vec3)
      origin = nOrigin.Duplicate()

      x_axis = nXAxis.Duplicate()
      x_axis.Unitize()

      ' Removes the part of nYAxis that lies along x (the * between vectors is a dot product). For
      ' x = (1,0,0) and nYAxis = (1,1,0), the dot is 1, so y = (0,1,0). A nYAxis parallel to
      ' nXAxis leaves a zero remainder.
      y_axis = nYAxis - x_axis * (nYAxis * x_axis)
      y_axis.Unitize()

      ' x × y makes the normal follow the order of the two given axes.
      z_axis = Vec3.CrossProduct(x_axis, y_axis)
      z_axis.Unitize()
    End Sub
    Public Sub New(nOrigin As Node3, nXAxis As Vec3, nYAxis As Vec3, nZAxis As Vec3)
      ' Starts from the world defaults, so any Nothing argument keeps its world axis or origin;
      ' the given vectors are neither unitized nor orthogonalized.
      Me.New()

      If nOrigin IsNot Nothing Then origin = nOrigin.Duplicate()
      If nXAxis IsNot Nothing Then x_axis = nXAxis.Duplicate()
      If nYAxis IsNot Nothing Then y_axis = nYAxis.Duplicate()
      If nZAxis IsNot Nothing Then z_axis = nZAxis.Duplicate()
    End Sub
    Public Sub New(other As Rhino.Geometry.Plane)
      Me.New()
      ' An invalid Rhino plane leaves the world XY frame at the default origin.
      If Not other.IsValid Then Return

      origin = New Node3(other.Origin, -1)
      x_axis = New Vec3(other.XAxis)
      y_axis = New Vec3(other.YAxis)
      z_axis = New Vec3(other.ZAxis)
    End Sub

    Public Shared ReadOnly Property World_XY As Plane
      Get
        ' Builds a new instance on each access, so callers may mutate the result.
        Return New Plane(New Node3(), Vec3.Unit_X, Vec3.Unit_Y, Vec3.Unit_Z)
      End Get
    End Property

    ''' <summary>
    ''' With origin (1,2,0), world axes and pt (4,6,5): diff = (3,4,5), s = 3, t = 4.
    ''' </summary>
    Public Sub Project(pt As Node3, ByRef s As Double, ByRef t As Double)
      Dim diff As Vec3 = pt - origin
      s = diff * x_axis
      t = diff * y_axis
    End Sub
    Public Sub Project(pt As Node3)
      Dim s As Double
      Dim t As Double
      Project(pt, s, t)

      ' Dropping the normal component moves the example point (4,6,5) to (4,6,0); the caller's
      ' Node3 is changed in place.
      Dim pp = PointAt(s, t)
      pt.Set(pp.x, pp.y, pp.z)
    End Sub
    Public Sub Project(pts As IList(Of Node3))
      For Each pt In pts
        Project(pt)
      Next
    End Sub

    Public Function PointAt(u As Double, v As Double) As Node3
      Return origin + x_axis * u + y_axis * v
    End Function
    Public Function PointAt(u As Double, v As Double, w As Double) As Node3
      Return origin + x_axis * u + y_axis * v + z_axis * w
    End Function

    ''' <summary>
    ''' Rescales lengths only; axes that are not perpendicular stay that way.
    ''' </summary>
    Public Sub Unitize()
      x_axis.Unitize()
      y_axis.Unitize()
      z_axis.Unitize()
    End Sub
  End Class
End Namespace
