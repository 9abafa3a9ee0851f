Namespace Grasshopper.Kernel.Geometry

  ''' <summary>
  ''' Mutable 2D vector held as a class, the planar counterpart of Vec3. The operators return new
  ''' instances, while Unitize modifies this one in place.
  ''' </summary>
  Public Class Vec2

    Public x As Double   '< x Coordinate
    Public y As Double   '< y Coordinate

    Private Shared m_angle_tolerance As Double = 0.0017453292519943296
    Private Shared m_unit_tolerance As Double = 1.0000000000000001E-32

    Public Sub New()
    End Sub
    Public Sub New(ByVal nX As Double, ByVal nY As Double)
      Me.x = nX
      Me.y = nY
    End Sub
    Public Sub New(ByVal other As Vec2)
      Me.x = other.x
      Me.y = other.y
    End Sub

    Public Overloads Shared Operator +(ByVal A As Vec2, ByVal B As Vec2) As Vec2
      Return New Vec2(A.x + B.x, A.y + B.y)
    End Operator
    Public Overloads Shared Operator -(ByVal A As Vec2, ByVal B As Vec2) As Vec2
      Return New Vec2(A.x - B.x, A.y - B.y)
    End Operator
    ''' <summary>Vector times vector is the dot product.</summary>
    Public Overloads Shared Operator *(ByVal A As Vec2, ByVal B As Vec2) As Double
      Return A.x * B.x + A.y * B.y
    End Operator
    Public Overloads Shared Operator *(ByVal V As Vec2, ByVal F As Double) As Vec2
      Return New Vec2(V.x * F, V.y * F)
    End Operator

    Public Function Length() As Double
      Return Math.Sqrt(Me.LengthSquared())
    End Function
    Public Function LengthSquared() As Double
      Return x * x + y * y
    End Function

    ''' <summary>
    ''' The vector turned a quarter turn, (y, -x), as Vec3.CreatePerpendicular gives in the plane.
    ''' A zero-length vector gives (0, 0).
    ''' </summary>
    Public Function CreatePerpendicular() As Vec2
      If (Me.LengthSquared < m_unit_tolerance) Then Return New Vec2(0.0, 0.0)
      Return New Vec2(Me.y, -Me.x)
    End Function

    Public Overloads Function ParallelTo(ByVal V As Vec2) As Parallax
      Return Me.ParallelTo(V, m_angle_tolerance)
    End Function
    ''' <summary>Zero-length input is reported as Divergent, never Parallel.</summary>
    Public Overloads Function ParallelTo(ByVal v As Vec2, ByVal angle_tol As Double) As Parallax
      Dim num As Double = Me.Length * v.Length
      If (num <= 0.0) Then Return Parallax.Divergent
      Dim angle As Double = ((Me.x * v.x) + (Me.y * v.y)) / num
      Dim cos_angle_tol As Double = Math.Cos(angle_tol)
      If (angle >= cos_angle_tol) Then Return Parallax.Parallel
      If (angle <= -cos_angle_tol) Then Return Parallax.AntiParallel
      Return Parallax.Divergent
    End Function

    ''' <summary>A zero-length vector becomes (1,0) instead of dividing by zero.</summary>
    Public Sub Unitize()
      Dim len As Double = Me.Length
      If (len < m_unit_tolerance) Then
        Me.x = 1.0
        Me.y = 0.0
      Else
        Dim t As Double = (1.0 / len)
        Me.x *= t
        Me.y *= t
      End If
    End Sub

    Public Overrides Function ToString() As String
      Return String.Format("{0:0.00}, {1:0.00}", Me.x, Me.y)
    End Function
  End Class

End Namespace
