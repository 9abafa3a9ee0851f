Imports Rhino.Geometry
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Namespace Grasshopper.Kernel.Geometry

  ''' <summary>
  ''' Mutable 3D vector held as a class. The operators return new instances, while Set and Unitize
  ''' modify this one in place.
  ''' </summary>
  <System.Diagnostics.DebuggerDisplay("{DebuggerDisplay()}")> _
  Public Class Vec3
    Implements IComparable(Of Vec3)

#Region "fields"

    Public x As Double   '< x Coordinate
    Public y As Double   '< y Coordinate
    Public z As Double   '< z Coordinate

    ''' <summary>
    ''' Angle tolerance in radians. PerpendicularTo and ParallelTo pass it to Math.Sin and Math.Cos.
    ''' </summary>
    Private Shared m_angle_tolerance As Double = 0.0017453292519943296
    ' NOTE: If you change m_unit_tolerance to >=1e-16, please also redefine Length()
    Private Shared m_unit_tolerance As Double = 1.0000000000000001E-32

#End Region

#Region "constructors & simple operators"

    ''' <summary>
    ''' Creates a new Vec3 instance.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Creates a new Vec3 instance.
    ''' </summary>
    ''' <param name="nX">x Coordinate.</param>
    ''' <param name="nY">y Coordinate.</param>
    ''' <param name="nZ">z Coordinate.</param>
    Public Sub New(ByVal nX As Double, ByVal nY As Double, ByVal nZ As Double)
      Me.x = nX
      Me.y = nY
      Me.z = nZ
    End Sub
    ''' <summary>
    ''' Creates a new Vec3 instance.
    ''' </summary>
    ''' <param name="other">Vector instance to copy.</param>
    Public Sub New(ByVal other As Vec3)
      Me.x = other.x
      Me.y = other.y
      Me.z = other.z
    End Sub
    ''' <summary>
    ''' Creates a new Vec3 instance.
    ''' </summary>
    ''' <param name="other">Vector to copy coordinates from.</param>
    Public Sub New(ByVal other As Vector3d)
      Me.x = other.X
      Me.y = other.Y
      Me.z = other.Z
    End Sub
    ''' <summary>
    ''' Creates a new Vec3 instance.
    ''' </summary>
    ''' <param name="other">Vector to copy coordinates from.</param>
    Public Sub New(ByVal other As Vector3f)
      Me.x = other.X
      Me.y = other.Y
      Me.z = other.Z
    End Sub
    ''' <summary>
    ''' Creates a copy of this instance.
    ''' </summary>
    ''' <returns>Copy of this instance.</returns>
    Public Function Duplicate() As Vec3
      Return New Vec3(Me)
    End Function
    ''' <summary>
    ''' Copy values from another Vec3 instance.
    ''' </summary>
    ''' <param name="other">Vector instance to copy.</param>
    Public Sub [Set](ByVal other As Vec3)
      Me.x = other.x
      Me.y = other.y
      Me.z = other.z
    End Sub
    ''' <summary>
    ''' Set individual coordinates.
    ''' </summary>
    ''' <param name="nX">x Coordinate.</param>
    ''' <param name="nY">y Coordinate.</param>
    ''' <param name="nZ">z Coordinate.</param>
    Public Sub [Set](ByVal nX As Double, ByVal nY As Double, ByVal nZ As Double)
      Me.x = nX
      Me.y = nY
      Me.z = nZ
    End Sub

#End Region

#Region "operators"
    Public Overloads Shared Operator +(ByVal A As Vec3, ByVal B As Vec3) As Vec3
      Return New Vec3(A.x + B.x, A.y + B.y, A.z + B.z)
    End Operator
    Public Overloads Shared Operator -(ByVal A As Vec3, ByVal B As Vec3) As Vec3
      Return New Vec3(A.x - B.x, A.y - B.y, A.z - B.z)
    End Operator
    ''' <summary>
    ''' Vector times vector is the dot product and returns a Double. For example, (1,2,3) * (4,5,6)
    ''' = 32.
    ''' </summary>
    Public Overloads Shared Operator *(ByVal A As Vec3, ByVal B As Vec3) As Double
      Return A.x * B.x + A.y * B.y + A.z * B.z
    End Operator
    ''' <summary>
    ''' Only the vector-times-scalar order is declared, so 2.0 * v has no matching operator here.
    ''' </summary>
    Public Overloads Shared Operator *(ByVal V As Vec3, ByVal F As Double) As Vec3
      Return New Vec3(V.x * F, V.y * F, V.z * F)
    End Operator

    Public Shared Function CrossProduct(ByVal A As Vec3, ByVal B As Vec3) As Vec3
      Return CrossProduct(A.x, A.y, A.z, B.x, B.y, B.z)
    End Function
    Public Shared Function CrossProduct(ByVal ax As Double, ByVal ay As Double, ByVal az As Double, ByVal bx As Double, ByVal by As Double, ByVal bz As Double) As Vec3
      ' Right-handed cross product, so operand order matters: CrossProduct(A, B) =
      ' -CrossProduct(B, A). Unit_X x Unit_Y gives Unit_Z.
      Return New Vec3(ay * bz - by * az, az * bx - bz * ax, ax * by - bx * ay)
    End Function
#End Region

#Region "properties"

    ''' <summary>
    ''' Each access builds a new instance, so mutating the result does not affect later calls.
    ''' </summary>
    Public Shared ReadOnly Property Unit_X() As Vec3
      Get
        Return New Vec3(1.0, 0.0, 0.0)
      End Get
    End Property
    Public Shared ReadOnly Property Unit_Y() As Vec3
      Get
        Return New Vec3(0.0, 1.0, 0.0)
      End Get
    End Property
    Public Shared ReadOnly Property Unit_Z() As Vec3
      Get
        Return New Vec3(0.0, 0.0, 1.0)
      End Get
    End Property

#End Region

#Region "methods"

    ''' <summary>
    ''' Compute length of this vector.
    ''' </summary>
    ''' <returns>Length of this vector.</returns>
    Public Function Length() As Double
      Return Math.Sqrt(Me.LengthSquared())
    End Function
    ''' <summary>
    ''' Compute the Length of the x and y coordinates.
    ''' </summary>
    ''' <returns>Length of the x and y coordinates.</returns>
    Public Function LengthFlat() As Double
      ' Drops z. For example, (3,4,12) gives LengthFlat 5 but Length 13.
      Return Math.Sqrt(Me.LengthSquaredFlat())
    End Function
    ''' <summary>
    ''' Compute square length of this vector.
    ''' </summary>
    ''' <returns>Square length of this vector.</returns>
    Public Function LengthSquared() As Double
      Return x * x + y * y + z * z
    End Function
    ''' <summary>
    ''' Compute square Length of the x and y coordinates.
    ''' </summary>
    ''' <returns>Square length of the x and y coordinates.</returns>
    Public Function LengthSquaredFlat() As Double
      Return x * x + y * y
    End Function

#End Region

#Region "properties"
    ''' <summary>
    ''' Gets a value indicating whether or not all coordinates in 
    ''' this tuple are valid numbers (not NaN).
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
      Get
        If Double.IsNaN(Me.x) Then Return False
        If Double.IsNaN(Me.y) Then Return False
        If Double.IsNaN(Me.z) Then Return False
        Return True
      End Get
    End Property
#End Region

#Region "System.Object overrides"
    Public Overrides Function ToString() As String
      Return String.Format("{0:0.00}, {1:0.00}, {2:0.00}", Me.x, Me.y, Me.z)
    End Function
    Public ReadOnly Property DebuggerDisplay() As String
      Get
        Return Me.ToString
      End Get
    End Property
#End Region

#Region "System.IComparable<Vec3> implementation"
    Public Function CompareTo(ByVal other As Vec3) As Integer Implements IComparable(Of Vec3).CompareTo
      If (other Is Nothing) Then
        Return 1
      End If
      If (Me.x = other.x) Then
        If (Me.y = other.y) Then
          Return Me.z.CompareTo(other.z)
        End If
        Return Me.y.CompareTo(other.y)
      End If
      Return Me.x.CompareTo(other.x)
    End Function
#End Region

#Region "vector functions"
    ''' <summary>
    ''' Create a vector that is perpendicular to this one.
    ''' </summary>
    ''' <returns>If the square length of the vector is less than 1.0e-32, then Vec3(0.0, 0.0, 0.0) is returned.
    ''' Otherwise, a perpendicular vector is returned.</returns>
    ''' <remarks>The result is the cross product with the world z-axis, or with
    ''' the world x-axis if this vector points along the z-axis.
    ''' The result is not unitized.</remarks>
    Public Function CreatePerpendicular() As Vec3
      If (Me.LengthSquared < m_unit_tolerance) Then
        Return New Vec3(0.0, 0.0, 0.0)
      ElseIf ((Math.Abs(Me.x) < m_unit_tolerance) AndAlso (Math.Abs(Me.y) < m_unit_tolerance)) Then
        Return Vec3.CrossProduct(Me, Vec3.Unit_X)
      End If
      ' Crossing with Unit_Z yields (y, -x, 0). For example, (3,4,5) gives (4,-3,0). The length
      ' equals LengthFlat, not 1.
      Return Vec3.CrossProduct(Me, Vec3.Unit_Z)
    End Function

    Public Function PerpendicularTo(ByVal v As Vec3) As Boolean
      Return Me.PerpendicularTo(v, m_angle_tolerance)
    End Function
    Public Function PerpendicularTo(ByVal v As Vec3, ByVal angle_tol As Double) As Boolean
      Dim num As Double = Me.Length * v.Length
      ' If either vector has zero length, the result is False.
      If (num <= 0.0) Then
        Return False
      End If
      ' This is |cos| of the angle between the vectors. A deviation d from a right angle has |cos|
      ' = sin(d), which is why the test compares against Sin(angle_tol).
      Dim angle As Double = Math.Abs((((Me.x * v.x) + (Me.y * v.y)) + (Me.z * v.z)) / num)
      Return (angle <= Math.Sin(angle_tol))
    End Function

    Public Overloads Function ParallelTo(ByVal V As Vec3) As Parallax
      Return Me.ParallelTo(V, m_angle_tolerance)
    End Function
    Public Overloads Function ParallelTo(ByVal v As Vec3, ByVal angle_tol As Double) As Parallax
      ' Zero-length input is reported as Divergent, never Parallel.
      Dim result As Parallax = Parallax.Divergent
      Dim num As Double = Me.Length * v.Length
      If (num <= 0.0) Then
        Return result
      End If

      Dim angle As Double = (((Me.x * v.x) + (Me.y * v.y)) + (Me.z * v.z)) / num
      Dim cos_angle_tol As Double = Math.Cos(angle_tol)
      ' cos >= cos(tol) means the vectors point within tol of the same direction. cos <= -cos(tol)
      ' means they point within tol of opposite directions.
      If (angle >= cos_angle_tol) Then
        result = Parallax.Parallel
      ElseIf (angle <= -cos_angle_tol) Then
        result = Parallax.AntiParallel
      End If
      Return result
    End Function

    Public Sub Unitize()
      Dim len As Double = Me.Length
      ' A zero-length vector becomes (1,0,0) instead of dividing by zero.
      If (len < m_unit_tolerance) Then
        Me.x = 1.0
        Me.y = 0.0
        Me.z = 0.0
      Else
        Dim t As Double = (1.0 / len)
        Me.x *= t
        Me.y *= t
        Me.z *= t
      End If
    End Sub
#End Region

  End Class

End Namespace
