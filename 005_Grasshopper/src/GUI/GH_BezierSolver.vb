Namespace Grasshopper.GUI
  ''' <summary>
  ''' Evaluates cubic bezier curves on the canvas.
  ''' </summary>
  Public NotInheritable Class GH_BezierSolver
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The point at parameter t (0 to 1) of the bezier with control points P0 to P3.
    ''' </summary>
    Public Shared Function PointAt(ByVal P0 As PointF, ByVal P1 As PointF, ByVal P2 As PointF, ByVal P3 As PointF, ByVal t As Single) As PointF
      Dim s As Single = 1.0F - t
      Dim a As Single = s * s * s
      Dim b As Single = 3.0F * s * s * t
      Dim c As Single = 3.0F * s * t * t
      Dim d As Single = t * t * t
      Return New PointF(a * P0.X + b * P1.X + c * P2.X + d * P3.X, a * P0.Y + b * P1.Y + c * P2.Y + d * P3.Y)
    End Function
  End Class
End Namespace
