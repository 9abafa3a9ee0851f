Namespace Grasshopper.Kernel.Geometry

  ''' <summary>
  ''' Mutable 2D point with an integer tag, the planar counterpart of Node3. Differences of nodes
  ''' are Vec2 vectors.
  ''' </summary>
  Public Class Node2

    Public x As Double   '< x Coordinate
    Public y As Double   '< y Coordinate
    ''' <summary>
    ''' -1 is the default for a node that has no index assigned. The constructor's optional argument
    ''' uses the same value.
    ''' </summary>
    Public tag As Integer = -1   '< User defined index

    Public Sub New()
    End Sub
    Public Sub New(ByVal nX As Double, ByVal nY As Double, Optional ByVal nI As Integer = -1)
      Me.x = nX
      Me.y = nY
      Me.tag = nI
    End Sub
    ''' <summary>
    ''' The copy includes the tag, so a duplicate keeps its index.
    ''' </summary>
    Public Sub New(ByVal other As Node2)
      Me.x = other.x
      Me.y = other.y
      Me.tag = other.tag
    End Sub

    Public Function Duplicate() As Node2
      Return New Node2(Me)
    End Function

    ''' <summary>
    ''' Subtracting two nodes gives the vector pointing from B to A.
    ''' </summary>
    Public Overloads Shared Operator -(ByVal A As Node2, ByVal B As Node2) As Vec2
      Return New Vec2(A.x - B.x, A.y - B.y)
    End Operator
    Public Overloads Shared Operator +(ByVal A As Node2, ByVal V As Vec2) As Node2
      Return New Node2(A.x + V.x, A.y + V.y)
    End Operator
    Public Overloads Shared Operator -(ByVal A As Node2, ByVal V As Vec2) As Node2
      Return New Node2(A.x - V.x, A.y - V.y)
    End Operator

    ''' <summary>
    ''' The squared distance avoids a square root, which is enough when only comparing distances.
    ''' </summary>
    Public Function DistanceSquared(ByVal other As Node2) As Double
      Return (x - other.x) * (x - other.x) + (y - other.y) * (y - other.y)
    End Function
    Public Function Distance(ByVal other As Node2) As Double
      Return Math.Sqrt(DistanceSquared(other))
    End Function

    Public Overrides Function ToString() As String
      ' Rounded to two decimals with the current culture, so the text is for display only and
      ' cannot be parsed back exactly.
      Return String.Format("{0:0.00}, {1:0.00}", Me.x, Me.y)
    End Function
  End Class

End Namespace
