Namespace Grasshopper.Kernel.Geometry

  ''' <summary>
  ''' Planar segment from A to B, the counterpart of Line3. Parameter t is 0 at A and 1 at B.
  ''' </summary>
  Public Class Line2

    Public Ax As Double
    Public Ay As Double
    Public Bx As Double
    Public By As Double

    ''' <summary>Absolute tolerance on the cross products in Intersect, as in Line3.</summary>
    Private Shared tolerance As Double = 0.00000000000001

    Public Sub New()
    End Sub
    Public Sub New(ByVal nAx As Double, ByVal nAy As Double, ByVal nBx As Double, ByVal nBy As Double)
      Me.Ax = nAx
      Me.Ay = nAy
      Me.Bx = nBx
      Me.By = nBy
    End Sub
    Public Sub New(ByVal nA As Node2, ByVal nB As Node2)
      Me.New(nA.x, nA.y, nB.x, nB.y)
    End Sub

    Public Function LengthSquared() As Double
      Return (Ax - Bx) * (Ax - Bx) + (Ay - By) * (Ay - By)
    End Function
    Public Function Length() As Double
      Return Math.Sqrt(LengthSquared())
    End Function

    ''' <summary>Point at a parameter; t is not clamped.</summary>
    Public Function PointAt(ByVal t As Double) As Node2
      Return New Node2(Ax + t * (Bx - Ax), Ay + t * (By - Ay))
    End Function

    ''' <summary>
    ''' Parameter of the point on the infinite line closest to (x, y); not clamped to 0..1. A
    ''' degenerate line gives 0.5.
    ''' </summary>
    Public Function ClosestPoint(ByVal x As Double, ByVal y As Double) As Double
      Dim len As Double = LengthSquared()
      If (len < 1.0E-32) Then Return 0.5
      Return ((x - Ax) * (Bx - Ax) + (y - Ay) * (By - Ay)) / len
    End Function
    Public Function ClosestPoint(ByVal pt As Node2) As Double
      Return ClosestPoint(pt.x, pt.y)
    End Function

    ''' <summary>
    ''' Intersects the infinite lines A and B. On Point, t is the parameter along A; on Parallel or
    ''' Coincident it is left as passed.
    ''' </summary>
    Public Overloads Shared Function Intersect(ByVal A As Line2, ByVal B As Line2, ByRef t As Double) As LineX
      Dim t1 As Double
      Return Intersect(A, B, t, t1)
    End Function
    ''' <summary>As Intersect with one parameter; t1 is the parameter along B.</summary>
    Public Overloads Shared Function Intersect(ByVal A As Line2, ByVal B As Line2, ByRef t0 As Double, ByRef t1 As Double) As LineX
      Dim denominator As Double = ((B.By - B.Ay) * (A.Bx - A.Ax)) - ((B.Bx - B.Ax) * (A.By - A.Ay))
      Dim numeratorA As Double = ((B.Bx - B.Ax) * (A.Ay - B.Ay)) - ((B.By - B.Ay) * (A.Ax - B.Ax))
      Dim numeratorB As Double = ((A.Bx - A.Ax) * (A.Ay - B.Ay)) - ((A.By - A.Ay) * (A.Ax - B.Ax))
      If (Math.Abs(denominator) < tolerance) Then
        If ((Math.Abs(numeratorA) < tolerance) AndAlso (Math.Abs(numeratorB) < tolerance)) Then Return LineX.Coincident
        Return LineX.Parallel
      End If
      t0 = (numeratorA / denominator)
      t1 = (numeratorB / denominator)
      Return LineX.Point
    End Function
  End Class

End Namespace
