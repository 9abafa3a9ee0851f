' Evaluates a graph that maps 0..1 to 0..1 along a quadratic rational curve from (0,0) to (1,1),
' shaped by one draggable control point held in Cx and Cy. When the grip moves, UpdateEquation
' discards the cached curve and copies the grip position back. Curve then refits lazily through
' FitConic, which chooses a weight for the middle control point and passes it to MakeConic.
' Diagonal points, and points that yield no usable weight, fall back to a straight line. ValueAt
' and IsValid treat points on the unit square's edges as degenerate. Drawing and evaluation both
' read the same cached curve.
Namespace Grasshopper.Kernel.Graphs
  Public Class GH_ConicGraph
    Inherits GH_AbstractGraph

#Region "Control Points"
    ''' <summary>
    ''' The default point (0.5, 0.5) lies on the diagonal, so a new graph returns t for every t.
    ''' </summary>
    Public Sub New()
      MyBase.New("Conic", "Conic curve evaluator")
      Me.Cx = 0.5
      Me.Cy = 0.5
    End Sub
    ''' <summary>
    ''' Only the control point is copied, so the duplicate fits its own curve on first use and never
    ''' shares the cached m_crv that DestroyCurve disposes.
    ''' </summary>
    Protected Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Dim g As New GH_ConicGraph
      g.Cx = Me.Cx
      g.Cy = Me.Cy
      Return g
    End Function
    Protected Overrides Sub CreateGrips()
      Me.ClearGrips()
      Me.AddGrip(New GH_GraphGrip(Me.Cx, Me.Cy))
    End Sub
#End Region

#Region "Geometry Generation"
    ''' <summary>
    ''' Cached fitted curve; Nothing means Curve must refit it from Cx and Cy on its next call.
    ''' </summary>
    Protected m_crv As Rhino.Geometry.NurbsCurve = Nothing
    Protected Sub DestroyCurve()
      If m_crv IsNot Nothing Then
        m_crv.Dispose()
        m_crv = Nothing
      End If
    End Sub
    Protected Function Curve() As Rhino.Geometry.NurbsCurve
      If m_crv Is Nothing Then m_crv = FitConic(New Rhino.Geometry.Point3d(Me.Cx, Me.Cy, 0.0))
      Return m_crv
    End Function
    Protected Function FitConic(ByVal S As Rhino.Geometry.Point3d) As Rhino.Geometry.NurbsCurve
      Dim crv As Rhino.Geometry.NurbsCurve = Nothing
      Dim s0 As Double = S.X
      Dim s1 As Double = S.Y
      ' A point on the diagonal skips fitting, so crv stays Nothing and the straight line below is
      ' returned.
      If s0 <> s1 Then
        ' Both assignments belong to the single-line If. A point below the diagonal is reflected
        ' through (0.5, 0.5), which moves it above the diagonal; the finished curve is mirrored
        ' across y = x further down to compensate.
        If s0 > s1 Then s0 = 1.0 - s0 : s1 = 1.0 - s1
        ' A point touching or outside the open unit square gets a fixed weight of one million
        ' instead of a fitted one.
        If (s0 <= 0) OrElse (s0 >= 1) OrElse (s1 <= 0) OrElse (s1 >= 1) Then
          crv = MakeConic(10 ^ 6)
        Else
          Dim h0 As Double = 1.0 - s1
          Dim h1 As Double = s1 - s0
          Dim h2 As Double = s0
          Dim a2 As Double = (2.0 * h2) / h1
          Dim a3 As Double = h0 - h2
          Dim r2 As Double = -h2 - Math.Sqrt(h0 * h2)
          Dim r3 As Double = -h2 + Math.Sqrt(h0 * h2)
          Dim b As Double = (2.0 * h2) / h1
          ' A point equidistant from both ends takes this branch, e.g. S = (0.25, 0.75): h0 = h2 =
          ' 0.25 and h1 = 0.5, so a3 = 0 and the weight is 0.5 / 0.5 = 1.
          If a3 = 0.0 Then
            crv = MakeConic(h1 / (2.0 * h2))
          Else
            ' Two candidate weights are tried, w1 first, e.g. S = (0.2, 0.6): h0 = 0.4, h1 = 0.4,
            ' h2 = 0.2, sqrt(0.08) ≈ 0.283, so w1 ≈ -1.414 is rejected and w2 ≈ 1.414 gives a
            ' weight of about 0.707; if both are negative, crv stays Nothing.
            Dim w1 As Double = a2 * (a3 / r2) - b
            Dim w2 As Double = a2 * (a3 / r3) - b
            If w1 >= 0.0 Then
              crv = MakeConic(1.0 / w1)
            ElseIf w2 >= 0.0 Then
              crv = MakeConic(1.0 / w2)
            End If
          End If
        End If
      End If
      If crv Is Nothing Then
        Return (New Rhino.Geometry.LineCurve(New Rhino.Geometry.Point3d(0, 0, 0), New Rhino.Geometry.Point3d(1, 1, 0))).ToNurbsCurve()
      Else
        If S.X > S.Y Then
          Dim xf As Rhino.Geometry.Transform = Rhino.Geometry.Transform.Mirror(New Rhino.Geometry.Point3d(0, 0, 0), New Rhino.Geometry.Vector3d(-1, 1, 0))
          crv.Transform(xf)
        End If
      End If
      Return crv
    End Function
    ''' <summary>
    ''' Builds a single-span rational quadratic (order 3, clamped knots 0,0,1,1) from (0,0) to
    ''' (1,1); only the middle control point varies, and its Y and its weight are both set to w.
    ''' </summary>
    Protected Function MakeConic(ByVal w As Double) As Rhino.Geometry.NurbsCurve
      Dim N As New Rhino.Geometry.NurbsCurve(3, True, 3, 3)
      N.Points(0) = New Rhino.Geometry.ControlPoint(0.0, 0.0, 0.0)
      N.Points(1) = New Rhino.Geometry.ControlPoint(0.0, w, 0.0, w)
      N.Points(2) = New Rhino.Geometry.ControlPoint(1.0, 1.0, 0.0)
      N.Knots(0) = 0.0 : N.Knots(1) = 0.0 : N.Knots(2) = 1.0 : N.Knots(3) = 1.0
      Return N
    End Function
#End Region

#Region "Access Methods"
    Public Overrides Function GDI_GraphPath(ByVal reg As System.Drawing.RectangleF) As System.Drawing.PointF()
      Return CurveToPointFArray(Curve, reg)
    End Function
    ''' <summary>
    ''' Inputs are clamped first, and the diagonal and edge cases answer directly, so the curve is
    ''' fitted only when it shapes the result; a point on the bottom or right edge returns 0 before
    ''' the top or left test can return 1.
    ''' </summary>
    Public Overrides Function ValueAt(ByVal t As Double) As Double
      If t <= 0 Then Return 0.0
      If t >= 1 Then Return 1.0
      Dim e As Double = 10 ^ -6
      If Me.Cx = Me.Cy Then Return t
      If (Me.Cy < e) OrElse (Me.Cx > 1 - e) Then Return 0
      If (Me.Cx < e) OrElse (Me.Cy > 1 - e) Then Return 1
      Return IntersectionEvaluate(Curve, t)
    End Function
    ''' <summary>
    ''' Destroying the cache first makes the next Curve call refit from the grip's new position.
    ''' </summary>
    Protected Overrides Sub UpdateEquation()
      Me.DestroyCurve()
      Me.Cx = Me.Grips(0).X
      Me.Cy = Me.Grips(0).Y
    End Sub
    ''' <summary>
    ''' Rejects the same edge positions that ValueAt collapses to a constant 0 or 1, except that a
    ''' diagonal point, even a corner such as (0,0), is valid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If Me.Cx = Me.Cy Then Return True
        Dim e As Double = 10 ^ -6
        If (Me.Cy < e) OrElse (Me.Cx > 1 - e) Then Return False
        If (Me.Cx < e) OrElse (Me.Cy > 1 - e) Then Return False
        Return True
      End Get
    End Property
#End Region

#Region "Properties"
    Public Overrides ReadOnly Property GraphTypeID() As System.Guid
      Get
        Return New Guid("{C6FB0727-30DA-47ff-AC6A-692624676835}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Conic_16x16
      End Get
    End Property
#End Region

#Region "Serialization"
    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("Cx", Me.Cx)
      writer.SetDouble("Cy", Me.Cy)
      Return True
    End Function
    ''' <summary>
    ''' The grip is rebuilt from the loaded values so it matches Cx and Cy.
    ''' </summary>
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Me.ClearGrips()
      Me.Cx = reader.GetDouble("Cx")
      Me.Cy = reader.GetDouble("Cy")
      Me.CreateGrips()
      Return True
    End Function
#End Region

  End Class
End Namespace
