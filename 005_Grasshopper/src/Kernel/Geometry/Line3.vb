Imports Rhino.Geometry
Imports System.Runtime.CompilerServices

Namespace Grasshopper.Kernel.Geometry
  ''' <summary>
  ''' Segment from A to B stored as six doubles. Parameter t is 0 at A and 1 at B.
  ''' </summary>
  Public Class Line3
#Region "fields"

    Public Ax As Double   '< x Coordinate
    Public Ay As Double   '< y Coordinate
    Public Az As Double   '< z Coordinate
    Public Bx As Double   '< x Coordinate
    Public By As Double   '< y Coordinate
    Public Bz As Double   '< z Coordinate

#End Region

#Region "constructors & simple operators"
    ''' <summary>
    ''' Absolute tolerance on the 2D cross products in Intersect. It does not scale with coordinate
    ''' size: two directions of length 1e-7 give |denominator| of at most 1e-14 and always count as
    ''' parallel.
    ''' </summary>
    Private Shared tolerance As Double = 0.00000000000001

    ''' <summary>
    ''' Creates a new Line3 instance.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Creates a new Line3 instance.
    ''' </summary>
    Public Sub New(ByVal nAx As Double, ByVal nAy As Double, ByVal nAz As Double, ByVal nBx As Double, ByVal nBy As Double, ByVal nBz As Double)
      Me.Ax = nAx
      Me.Ay = nAy
      Me.Az = nAz
      Me.Bx = nBx
      Me.By = nBy
      Me.Bz = nBz
    End Sub
    ''' <summary>
    ''' Creates a new Line3 instance.
    ''' </summary>
    ''' <param name="nA">First point of line.</param>
    ''' <param name="nB">Second point of line.</param>
    Public Sub New(ByVal nA As Node3, ByVal nB As Node3)
      Me.Ax = nA.x
      Me.Ay = nA.y
      Me.Az = nA.z
      Me.Bx = nB.x
      Me.By = nB.y
      Me.Bz = nB.z
    End Sub
    ''' <summary>
    ''' Creates a new Line3 instance.
    ''' </summary>
    ''' <param name="other">Line3 instance to copy.</param>
    Public Sub New(ByVal other As Line3)
      Me.Set(other)
    End Sub
    ''' <summary>
    ''' Creates a copy of this instance.
    ''' </summary>
    ''' <returns>Copy of this instance.</returns>
    Public Function Duplicate() As Line3
      Return New Line3(Me)
    End Function

    ''' <summary>
    ''' Copy values from another Line3 instance.
    ''' </summary>
    ''' <param name="other">Line3 instance to copy.</param>
    Public Sub [Set](ByVal other As Line3)
      Me.Ax = other.Ax
      Me.Ay = other.Ay
      Me.Az = other.Az
      Me.Bx = other.Bx
      Me.By = other.By
      Me.Bz = other.Bz
    End Sub
    ''' <summary>
    ''' Set individual coordinates.
    ''' </summary>
    ''' <param name="A">First point of line.</param>
    ''' <param name="B">Second point of line.</param>
    Public Sub [Set](ByVal A As Node3, ByVal B As Node3)
      Me.Ax = A.x
      Me.Ay = A.y
      Me.Az = A.z
      Me.Bx = B.x
      Me.By = B.y
      Me.Bz = B.z
    End Sub
#End Region

#Region "methods"

    ''' <summary>
    ''' Length of this line.
    ''' </summary>
    ''' <returns>Length of the line.</returns>
    Public Function Length() As Double
      Return Math.Sqrt(Me.LengthSquared())
    End Function
    ''' <summary>
    ''' Square of the length of the line.
    ''' </summary>
    ''' <returns>Square of the length of this line.</returns>
    Public Function LengthSquared() As Double
      Return (Me.Ax - Me.Bx) * (Me.Ax - Me.Bx) + (Me.Ay - Me.By) * (Me.Ay - Me.By) + (Me.Az - Me.Bz) * (Me.Az - Me.Bz)
    End Function
    ''' <summary>
    ''' Evaluate a point on this Line.
    ''' </summary>
    ''' <param name="t">Line parameter.</param>
    ''' <returns>Point on line.</returns>
    Public Function PointAt(ByVal t As Double) As Node3
      ' t is not clamped, so t = 2 gives a point beyond B. The returned node has tag -1.
      Return New Node3(Me.Ax + t * (Me.Bx - Me.Ax), Me.Ay + t * (Me.By - Me.Ay), Me.Az + t * (Me.Bz - Me.Az), -1)
    End Function
    ''' <summary>
    ''' Find the line parameter that produces the point where the line is
    ''' closest to a point. This works just like Rhino Line Geometry.
    ''' </summary>
    ''' <param name="pt">Point of interest.</param>
    ''' <returns>Line parameter of the closes point on the line.
    ''' To get the point, use the PointAt(t) function.</returns>
    Public Function ClosestPoint(ByVal pt As Node3) As Double
      Return Me.ClosestPoint(pt.x, pt.y, pt.z)
    End Function
    ''' <summary>
    ''' Find the line parameter that produces the point where the line is
    ''' closest to a point. This works just like Rhino Line Geometry.
    ''' </summary>
    ''' <param name="x">x Coordinate.</param>
    ''' <param name="y">y Coordinate.</param>
    ''' <param name="z">z Coordinate.</param>
    ''' <returns>Line parameter of the closes point on the line.
    ''' To get the point, use the PointAt(t) function.</returns>
    Public Function ClosestPoint(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
      Dim len As Double = Me.LengthSquared()
      ' A degenerate line has every point at A. Returning 0.5 avoids dividing by a near-zero
      ' length.
      If (len < 1.0E-32) Then
        Return 0.5
      End If
      ' Computes (P-A)·(B-A)/|B-A|², with some factor pairs sign-flipped. For example, A=(0,0,0),
      ' B=(10,0,0) and P=(3,5,0) give 30/100 = 0.3. The result is not clamped to 0..1.
      Return (((Me.Ay - y) * (Me.Ay - Me.By)) - ((Me.Ax - x) * (Me.Bx - Me.Ax)) + ((Me.Az - z) * (Me.Az - Me.Bz))) / len
    End Function
    ''' <summary>
    ''' Computes the shortest distance from a point to this line.
    ''' </summary>
    ''' <param name="pt">Point to check.</param>
    ''' <returns>The shortest distance.</returns>
    Public Function DistanceTo(ByVal pt As Node3) As Double
      Return Me.DistanceTo(pt.x, pt.y, pt.z)
    End Function
    ''' <summary>
    ''' Computes the shortest distance from a point to this line.
    ''' </summary>
    ''' <param name="x">x Coordinate.</param>
    ''' <param name="y">y Coordinate.</param>
    ''' <param name="z">z Coordinate.</param>
    ''' <returns>The shortest distance.</returns>
    Public Function DistanceTo(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
      Return Math.Sqrt(DistanceToSquared(x, y, z))
    End Function
    ''' <summary>
    ''' Computes the square of the shortest distance from a point to this line.
    ''' </summary>
    ''' <param name="pt">Point to check.</param>
    ''' <returns>The square of the shortest distance.</returns>
    Public Function DistanceToSquared(ByVal pt As Node3) As Double
      Return Me.DistanceToSquared(pt.x, pt.y, pt.z)
    End Function
    ''' <summary>
    ''' Computes the square of the shortest distance from a point to this line.
    ''' </summary>
    ''' <param name="x">x Coordinate.</param>
    ''' <param name="y">y Coordinate.</param>
    ''' <param name="z">z Coordinate.</param>
    ''' <returns>The square of the shortest distance.</returns>
    Public Function DistanceToSquared(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
      ' Measures to the infinite line through A and B, not to the segment. For example, P=(15,1,0)
      ' against A=(0,0,0), B=(10,0,0) gives 1, not the distance to B.
      Dim t As Double = Me.ClosestPoint(x, y, z)
      Dim C As Node3 = Me.PointAt(t)
      Return C.DistanceSquared(x, y, z)
    End Function

#End Region

#Region "static functions"
    Public Overloads Shared Function Intersect(ByVal A As Line3, ByVal B As Line3, ByRef t As Double) As LineX
      Return Line3.Intersect(A.Ax, A.Ay, A.Az, A.Bx, A.By, A.Bz, B.Ax, B.Ay, B.Az, B.Bx, B.By, B.Bz, t)
    End Function
    ''' <summary>
    ''' Only x and y enter the test, so the z arguments do not affect the result; these are the xy
    ''' projections of the infinite lines AB and CD. denominator is the 2D cross product of the two
    ''' directions, and t is the parameter along AB.
    ''' </summary>
    Public Overloads Shared Function Intersect(ByVal Ax As Double, ByVal Ay As Double, ByVal Az As Double, ByVal Bx As Double, ByVal By As Double, ByVal Bz As Double, ByVal Cx As Double, ByVal Cy As Double, ByVal Cz As Double, ByVal Dx As Double, ByVal Dy As Double, ByVal Dz As Double, ByRef t As Double) As LineX
      Dim denominator As Double = ((Dy - Cy) * (Bx - Ax)) - ((Dx - Cx) * (By - Ay))
      Dim numeratorA As Double = ((Dx - Cx) * (Ay - Cy)) - ((Dy - Cy) * (Ax - Cx))
      ' On Parallel or Coincident, t is left as the caller passed it, so check the returned LineX
      ' before reading t.
      If (Math.Abs(denominator) < tolerance) Then
        Dim numeratorB As Double = ((Bx - Ax) * (Ay - Cy)) - ((By - Ay) * (Ax - Cx))
        ' numeratorA and numeratorB both near zero means C lies on the line through A and B.
        If ((Math.Abs(numeratorA) < tolerance) AndAlso (Math.Abs(numeratorB) < tolerance)) Then
          Return LineX.Coincident
        End If
        Return LineX.Parallel
      End If
      ' t is not clamped. Values outside 0..1 mean the lines cross beyond A or B.
      t = (numeratorA / denominator)
      Return LineX.Point
    End Function
    Public Overloads Shared Function Intersect(ByVal A As Line3, ByVal B As Line3, ByRef t0 As Double, ByRef t1 As Double) As LineX
      Return Line3.Intersect(A.Ax, A.Ay, A.Az, A.Bx, A.By, A.Bz, B.Ax, B.Ay, B.Az, B.Bx, B.By, B.Bz, t0, t1)
    End Function
    ''' <summary>
    ''' t1 is the parameter along CD. For example, A=(0,0), B=(2,0), C=(1,-1), D=(1,1) give denominator=4,
    ''' t0=0.5 and t1=0.5, both at (1,0).
    ''' </summary>
    Public Overloads Shared Function Intersect(ByVal Ax As Double, ByVal Ay As Double, ByVal Az As Double, ByVal Bx As Double, ByVal By As Double, ByVal Bz As Double, ByVal Cx As Double, ByVal Cy As Double, ByVal Cz As Double, ByVal Dx As Double, ByVal Dy As Double, ByVal Dz As Double, ByRef t0 As Double, ByRef t1 As Double) As LineX
      Dim denominator As Double = ((Dy - Cy) * (Bx - Ax)) - ((Dx - Cx) * (By - Ay))
      Dim numeratorA As Double = ((Dx - Cx) * (Ay - Cy)) - ((Dy - Cy) * (Ax - Cx))
      Dim numeratorB As Double = ((Bx - Ax) * (Ay - Cy)) - ((By - Ay) * (Ax - Cx))
      If (Math.Abs(denominator) < tolerance) Then
        If ((Math.Abs(numeratorA) < tolerance) AndAlso (Math.Abs(numeratorB) < tolerance)) Then
          Return LineX.Coincident
        End If
        Return LineX.Parallel
      End If
      t0 = (numeratorA / denominator)
      t1 = (numeratorB / denominator)
      Return LineX.Point
    End Function

#End Region

  End Class

End Namespace
