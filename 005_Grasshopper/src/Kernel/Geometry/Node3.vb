Imports Rhino.Geometry
Imports System.Runtime.CompilerServices
Imports System.Runtime.InteropServices

Namespace Grasshopper.Kernel.Geometry

  ''' <summary>
  ''' Mutable 3D point with an integer tag. Fields are public and changed in place, so two holders
  ''' of one instance see each other's edits. Use Duplicate for an independent copy.
  ''' </summary>
  <System.Diagnostics.DebuggerDisplay("{DebuggerDisplay()}")> _
  Public Class Node3
    Implements IComparable(Of Node3)

#Region "fields"

    Public x As Double   '< x Coordinate
    Public y As Double   '< y Coordinate
    Public z As Double   '< z Coordinate
    ''' <summary>
    ''' Every constructor sets tag to -1 when none is given. Coincident, CompareTo and the distance
    ''' functions ignore tag.
    ''' </summary>
    Public tag As Integer   '< User defined index

#End Region

#Region "constructors & simple operators"
    ''' <summary>
    ''' Creates a new Node3 instance.
    ''' </summary>
    Public Sub New()

      Me.x = 0.0
      Me.y = 0.0
      Me.z = 0.0
      Me.tag = -1

    End Sub
    ''' <summary>
    ''' Creates a new Node3 instance.
    ''' </summary>
    ''' <param name="nX">x Coordinate.</param>
    ''' <param name="nY">y Coordinate.</param>
    ''' <param name="nZ">z Coordinate.</param>
    ''' <param name="nI">User data.</param>
    Public Sub New(ByVal nX As Double, ByVal nY As Double, ByVal nZ As Double, Optional ByVal nI As Integer = -1)

      Me.x = nX
      Me.y = nY
      Me.z = nZ
      Me.tag = nI

    End Sub
    ''' <summary>
    ''' Creates a new Node3 instance.
    ''' </summary>
    ''' <param name="other">Node instance to copy.</param>
    Public Sub New(ByVal other As Node3)

      Me.x = other.x
      Me.y = other.y
      Me.z = other.z
      Me.tag = other.tag

    End Sub
    ''' <summary>
    ''' Creates a new Node3 instance.
    ''' </summary>
    ''' <param name="other">Point to copy coordinates from.</param>
    Public Sub New(ByVal other As Point3d, Optional ByVal nI As Integer = -1)

      Me.x = other.X
      Me.y = other.Y
      Me.z = other.Z
      Me.tag = nI

    End Sub
    ''' <summary>
    ''' Creates a new Node3 instance.
    ''' </summary>
    ''' <param name="other">Point to copy coordinates from.</param>
    Public Sub New(ByVal other As Point3f, Optional ByVal nI As Integer = -1)

      ' Point3f components widen from Single to Double, so the stored value is whatever the float
      ' held. For example, 0.1f becomes 0.100000001490116.
      Me.x = other.X
      Me.y = other.Y
      Me.z = other.Z
      Me.tag = nI

    End Sub

    ''' <summary>
    ''' Creates a copy of this instance.
    ''' </summary>
    ''' <returns>Copy of this instance.</returns>
    Public Function Duplicate() As Node3

      Return New Node3(Me)

    End Function
    ''' <summary>
    ''' Copy values from another Node3 instance.
    ''' </summary>
    ''' <param name="other">Node instance to copy.</param>
    Public Sub [Set](ByVal other As Node3)

      Me.x = other.x
      Me.y = other.y
      Me.z = other.z
      Me.tag = other.tag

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
    ''' <summary>
    ''' The difference of two points is the vector from B to A. Neither tag carries over.
    ''' </summary>
    Public Overloads Shared Operator -(ByVal A As Node3, ByVal B As Node3) As Vec3
      Return New Vec3(A.x - B.x, A.y - B.y, A.z - B.z)
    End Operator
    ''' <summary>
    ''' The result keeps P.tag, so a moved node keeps its tag.
    ''' </summary>
    Public Overloads Shared Operator +(ByVal P As Node3, ByVal V As Vec3) As Node3
      Return New Node3(V.x + P.x, V.y + P.y, V.z + P.z, P.tag)
    End Operator
#End Region

#Region "methods"
    ''' <summary>
    ''' Shift the current Node by a certain amount.
    ''' </summary>
    ''' <param name="dx">Offset in x Direction.</param>
    ''' <param name="dy">Offset in y Direction.</param>
    ''' <param name="dz">Offset in z Direction.</param>
    Public Sub Offset(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)

      ' Moves the node in place and leaves tag unchanged.
      Me.x += dx
      Me.y += dy
      Me.z += dz

    End Sub

    ''' <summary>
    ''' Compute distance from another Node3.
    ''' </summary>
    ''' <param name="other">Node to compute distance from.</param>
    ''' <returns>Distance from other.</returns>
    Public Function Distance(ByVal other As Node3) As Double

      Return Math.Sqrt(Me.DistanceSquared(other))

    End Function
    ''' <summary>
    ''' Compute distance from another Node3.
    ''' </summary>
    ''' <param name="ox">Other x Coordinate.</param>
    ''' <param name="oy">Other y Coordinate.</param>
    ''' <param name="oz">Other z Coordinate.</param>
    ''' <returns>Distance from other.</returns>
    Public Function Distance(ByVal ox As Double, ByVal oy As Double, ByVal oz As Double) As Double

      Return Math.Sqrt(Me.DistanceSquared(ox, oy, oz))

    End Function
    ''' <summary>
    ''' Compute square distance from another Node3.
    ''' </summary>
    ''' <param name="other">Node to compute square distance from.</param>
    ''' <returns>Square distance from other.</returns>
    Public Function DistanceSquared(ByVal other As Node3) As Double

      Return Me.DistanceSquared(other.x, other.y, other.z)

    End Function
    ''' <summary>
    ''' Compute square distance from another Node3.
    ''' </summary>
    ''' <param name="ox">Other x Coordinate.</param>
    ''' <param name="oy">Other y Coordinate.</param>
    ''' <param name="oz">Other z Coordinate.</param>
    ''' <returns>Square distance from other.</returns>
    Public Function DistanceSquared(ByVal ox As Double, ByVal oy As Double, ByVal oz As Double) As Double

      ' Squared distance skips the square root, so compare it against a squared tolerance. For
      ' example, (0,0,0) to (3,4,0) gives 25, and Distance gives 5.
      Return (x - ox) * (x - ox) + (y - oy) * (y - oy) + (z - oz) * (z - oz)

    End Function

    ''' <summary>
    ''' Determine if this Node has the same coordinates than other.
    ''' </summary>
    ''' <param name="other">Node to compare with.</param>
    ''' <returns>True if all coordinates are identical, False otherwise.</returns>
    Public Function Coincident(ByVal other As Node3) As Boolean
      ' Uses exact floating-point equality with no tolerance, so 0.1 + 0.2 and 0.3 are not
      ' coincident. Tag is not compared.
      Return (Me.x = other.x AndAlso Me.y = other.y AndAlso Me.z = other.z)
    End Function
    ''' <summary>
    ''' Determine if this Node has the same x and y coordinates than other.
    ''' </summary>
    ''' <param name="other">Node to compare with.</param>
    ''' <returns>True if x and y coordinates are identical, False otherwise.</returns>
    Public Function CoincidentFlat(ByVal other As Node3) As Boolean
      ' Same exact test as Coincident, but z is ignored.
      Return (Me.x = other.x AndAlso Me.y = other.y)
    End Function

#End Region

#Region "properties"
    ''' <summary>
    ''' Gets a value indicating whether or not all coordinates in 
    ''' this tuple are valid numbers (not NaN).
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
      Get
        ' Only NaN is rejected. Infinite coordinates still count as valid.
        If Double.IsNaN(Me.x) Then Return False
        If Double.IsNaN(Me.y) Then Return False
        If Double.IsNaN(Me.z) Then Return False
        Return True
      End Get
    End Property

#End Region

#Region "System.IComparable<Node3> implementation"
    ''' <summary>
    ''' Orders by x, then y, then z. Tag is ignored, so nodes that differ only in tag compare as 0.
    ''' A Nothing argument sorts before this node.
    ''' </summary>
    Public Function CompareTo(ByVal other As Node3) As Integer Implements IComparable(Of Node3).CompareTo
      If ((other Is Nothing)) Then
        Return 1
      End If
      ' When x is NaN, "=" is False and Double.CompareTo decides, which ranks NaN below every
      ' number.
      If (x = other.x) Then
        If (y = other.y) Then
          Return z.CompareTo(other.z)
        End If
        Return y.CompareTo(other.y)
      End If
      Return x.CompareTo(other.x)
    End Function
#End Region

#Region "System.Object overrides"
    Public Overrides Function ToString() As String
      Return String.Format("{0:0.00},{1:0.00},{2:0.00} ({3})", x, y, z, tag)
    End Function
    Public ReadOnly Property DebuggerDisplay() As String
      Get
        Return Me.ToString
      End Get
    End Property
#End Region

  End Class

End Namespace
