' Maps an input t in [0,1] to an output in [0,1] through a rational quadratic curve running from
' (0,0) to (1,1), shaped by one draggable point (Cx, Cy). When the grip moves, UpdateEquation
' stores the new point and drops the cached NURBS curve. Curve() then rebuilds it lazily through
' FitConic and MakeConic, and both ValueAt and the GDI path read that cache. A point on the
' diagonal gives the identity map, and points touching the square's edges give a constant 0 or 1.
' Cx and Cy are the only persisted state; Read rebuilds the grip from them.
Imports Grasshopper.GUI
Imports Rhino.Geometry
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Graphs

  ''' <summary>
  ''' GH_ConicGraph represents a conic curve spanning the [0,1]^2 domain in value space (control space).
  ''' </summary>
  Public Class GH_ConicGraph
    Inherits GH_AbstractGraph

    ''' <summary>
    ''' Default initialization of a conic curve.
    ''' </summary>
    Public Sub New()
      MyBase.New("Conic", "Conic curve evaluator")
      ' The centre point lies on the diagonal, so a new graph starts as the identity map.
      Cx = 0.5 : Cy = 0.5
    End Sub

    ''' <summary>
    ''' Clone this curve and return a clone.
    ''' </summary>
    Protected Overloads Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
      Dim graph As New GH_ConicGraph
      ' Only the control point is copied; the duplicate builds its own cached curve on first use.
      graph.Cx = Cx : graph.Cy = Cy
      Return graph
    End Function

    ''' <summary>
    ''' Override this method to create grips.
    ''' </summary>
    Protected Overrides Sub CreateGrips()
      ClearGrips() : AddGrip(New GH_GraphGrip(Cx, Cy))
    End Sub

#Region "Intersection"
    ''' <summary>
    ''' Lazily built curve shared by ValueAt and GDI_GraphPath. Nothing means it must be rebuilt
    ''' from Cx, Cy.
    ''' </summary>
    Private m_crv As Rhino.Geometry.NurbsCurve = Nothing

    ''' <summary>
    ''' Discard cached Nurbs curve.
    ''' </summary>
    Protected Sub DestroyCurve()
      If (m_crv IsNot Nothing) Then m_crv.Dispose() : m_crv = Nothing
    End Sub
    ''' <summary>
    ''' Get or create a Nurbs curve used for intersection purposes.
    ''' </summary>
    Protected Function Curve() As Rhino.Geometry.NurbsCurve
      If (m_crv Is Nothing) Then m_crv = FitConic(New Point3d(Cx, Cy, 0))
      Return m_crv
    End Function

#End Region

#Region "Graph Calculations"

    ''' <summary>
    ''' Finds the weight of the middle control point so that the conic from (0,0) to (1,1) passes
    ''' near S. Example: S=(0.2,0.6) gives r=0.4, q=0.4, w=0.2, x=1, y=0.2 and sqrt(r*w)≈0.283. That
    ''' makes x04≈-1.414, which is rejected, and x05≈1.414, so the weight is about 0.707.
    ''' </summary>
    Protected Function FitConic(ByVal S As Point3d) As Rhino.Geometry.NurbsCurve
      Dim C As NurbsCurve = Nothing

      Dim u = S.X
      Dim v = S.Y

      If u = v Then
        ' Straight line from (0,0) to (1,1)
      Else
        ' Points below the diagonal are reflected through (0.5,0.5) so the fit only has to handle
        ' u<v. The result is mirrored back further down.
        Dim swap = (u > v)
        If (swap) Then
          u = 1 - u
          v = 1 - v
        End If

        If (u <= 0) OrElse (u >= 1) OrElse (v <= 0) OrElse (v >= 1) Then
          ' A point on the edge of the unit square gets a huge weight, which pulls the curve
          ' almost onto the corner (0,1).
          C = MakeConic(1000000)
        Else
          Dim r, q, w, x, y As Double
          r = 1 - v
          q = v - u
          w = u
          x = 2 * w / q
          y = r - w
          Dim x01 As Double = -w - System.Math.Sqrt(r * w)
          Dim x02 As Double = -w + System.Math.Sqrt(r * w)
          Dim x03 As Double = 2 * w / q

          ' y=0 means u+v=1, i.e. S lies on the anti-diagonal, where the weight is simply q/(2w).
          ' For example, (0.25,0.75) gives 1.
          If (Math.Abs(y) = 0) Then
            C = MakeConic(q / (2 * w))
          Else
            Dim x04 As Double = x * (y / x01) - x03
            Dim x05 As Double = x * (y / x02) - x03
            If (x04 >= 0.0) Then
              ' commit to 'x04'
              C = MakeConic(1.0 / x04)
            ElseIf (x05 >= 0.0) Then
              ' commit to 'x05'
              C = MakeConic(1.0 / x05)
            End If
          End If
        End If
      End If

      ' Reached on the diagonal, or when neither x04 nor x05 is non-negative; a straight line is
      ' used in both cases.
      If (C Is Nothing) Then
        Return (New LineCurve(New Point3d(0, 0, 0), New Point3d(1, 1, 0))).ToNurbsCurve()
      Else
        ' Mirrors across the line y=x (plane normal (-1,1)), which swaps x and y. This returns the
        ' curve to the side of the original point.
        If (S.X > S.Y) Then C.Transform(Rhino.Geometry.Transform.Mirror(New Point3d(0, 0, 0), New Vector3d(-1, +1, 0)))
        Return C
      End If

    End Function
    ''' <summary>
    ''' Rational order-3 curve with three points. The middle point has homogeneous coordinates
    ''' (0,w,0,w), i.e. the corner (0,1) carrying weight w. A larger w bends the curve further
    ''' toward that corner.
    ''' </summary>
    Protected Function MakeConic(ByVal w As Double) As Rhino.Geometry.NurbsCurve
      Dim C As New NurbsCurve(3, True, 3, 3)
      C.Points(0) = New ControlPoint(0, 0, 0)
      C.Points(1) = New ControlPoint(0, w, 0, w)
      C.Points(2) = New ControlPoint(1, 1, 0)
      C.Knots(0) = 0.0
      C.Knots(1) = 0.0
      C.Knots(2) = 1.0
      C.Knots(3) = 1.0
      Return C
    End Function

#End Region

#Region "Graph Render"

    Public Overrides Function GDI_GraphPath(ByVal reg As Drawing.RectangleF) As Drawing.PointF()
      ' Drawing uses the same cached curve as evaluation, so the plot and the values always match.
      Return GH_AbstractGraph.CurveToPointFArray(Curve(), reg)
    End Function

#End Region

#Region "Evaluate"

    Public Overrides Function ValueAt(ByVal t As Double) As Double
      If (t <= 0.0) Then Return 0
      If (t >= 1.0) Then Return 1
      Dim epsilon As Double = 0.000001

      Dim a As Double = Cx, b As Double = Cy
      ' Example: Cx=0, Cy=0.5 passes the outer test but fails the inner one, so it returns 1.
      ' Cx=0.5, Cy=0 fails the outer test, so it returns 0.
      If (a = b) Then
        Return t
      ElseIf ((b >= epsilon) AndAlso (a <= (1.0 - epsilon))) Then
        If ((a >= epsilon) AndAlso (b <= (1.0 - epsilon))) Then
          Return IntersectionEvaluate(Curve(), t)
        Else
          Return 1
        End If
      Else
        Return 0
      End If

    End Function

#End Region

#Region "Grip Events"

    Protected Overrides Sub UpdateEquation()
      ' The cache is dropped before the grip is read, so the next Curve() call fits the new point.
      DestroyCurve() : Cx = Grips(0).X : Cy = Grips(0).Y
    End Sub

#End Region

#Region "Property Members"

    ''' <summary>
    ''' Uses the same thresholds as ValueAt. The graph counts as valid exactly when ValueAt returns
    ''' t or uses the curve, not a constant.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid As Boolean
      Get
        If (Cx = Cy) Then Return True
        Dim epsilon As Double = 0.000001

        If ((Cy >= epsilon) AndAlso (Cx <= (1.0 - epsilon))) Then
          If ((Cx >= epsilon) AndAlso (Cy <= (1.0 - epsilon))) Then Return True Else Return False
        Else
          Return False
        End If

      End Get
    End Property

    Public Overrides ReadOnly Property GraphTypeID As System.Guid
      Get
        Return New Guid("{C6FB0727-30DA-47ff-AC6A-692624676835}")
      End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16 As System.Drawing.Image
      Get
        Return My.Resources.Res_ContextMenu.Graph_Conic_16x16
      End Get
    End Property

#End Region

#Region "Serialization"

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      writer.SetDouble("Cx", Cx) : writer.SetDouble("Cy", Cy)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ClearGrips() : Cx = reader.GetDouble("Cx") : Cy = reader.GetDouble("Cy")
      CreateGrips()
      Return True
    End Function

#End Region

  End Class

End Namespace
