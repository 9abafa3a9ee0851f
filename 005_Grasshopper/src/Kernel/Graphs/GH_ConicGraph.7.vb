' Models a graph as a rational quadratic (conic) arc from (0,0) to (1,1), shaped by one draggable
' point (Cx, Cy). FitConic turns that point into a weight for the middle control point. It solves
' only above the diagonal and mirrors the result when the point lies below it. MakeConic builds
' the three-point curve for a given weight, and Curve caches the fitted arc until UpdateEquation
' discards it through DestroyCurve. ValueAt and IsValid use the same edge tolerance, so the points
' that ValueAt answers with a constant 0 or 1 are exactly the ones IsValid rejects.
Option Explicit On
Option Infer On

Imports System
Imports System.Drawing

Imports Rhino
Imports Rhino.Geometry

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Graphs
  Public Class GH_ConicGraph : Inherits GH_AbstractGraph

#Region "Fields and Properties"

    ''' <summary>
    ''' Position of the single shaping grip. (0.5, 0.5) lies on the diagonal, so the default graph
    ''' is the straight identity line.
    ''' </summary>
    Dim Cx As Double = 0.5
    Dim Cy As Double = 0.5

#End Region

#Region "Construction"

    Protected Overrides Function CreateDerivedDuplicate() As Kernel.GH_AbstractGraph
      ' Only the shaping point is copied; the new instance fits its own curve when it is first
      ' asked for one.
      Return New GH_ConicGraph With {.Cx = Me.Cx, .Cy = Me.Cy}
    End Function
    Public Sub New()
      MyBase.New("Conic", "Conic curve evaluator")
    End Sub

    Protected Overrides Sub CreateGrips()
      ClearGrips()
      AddGrip(New GH_GraphGrip(Me.Cx, Me.Cy))
    End Sub

#End Region

#Region "Cache"

    Protected Sub DestroyCurve()
      If (m_crv Is Nothing = False) Then
        m_crv.Dispose()
        m_crv = Nothing
      End If
    End Sub

#End Region

#Region "Curve"
    Protected Function Curve() As Rhino.Geometry.NurbsCurve
      If (m_crv Is Nothing) Then
        ' Fitted lazily from the current shaping point and reused until DestroyCurve clears it.
        m_crv = Me.FitConic(New Point3d(Me.Cx, Me.Cy, 0))
      End If
      Return m_crv
    End Function
    Protected Function FitConic(ByVal S As Point3d) As Rhino.Geometry.NurbsCurve
      Dim conic As NurbsCurve = Nothing

      ' verify start parameter
      Dim m As Double = S.X
      Dim n As Double = S.Y
      ' A point on the diagonal skips fitting entirely. conic stays Nothing, so the straight-line
      ' fallback below is used.
      If (m <> n) Then
        If (m > n) Then
          '    The math below wants 0.0 <= x <= y <= 1.0 and no
          '    reason to restict the mirrored values of outside
          '    the domain.
          m = 1.0 - m
          n = 1.0 - n
        End If

        If (m <= 0.0 OrElse m >= 1.0 OrElse n <= 0.0 OrElse n >= 1.0) Then
          ' Tangents will approach linear.  Make an accurate line.
          ' If it is a line, then use a huge weight
          conic = Me.MakeConic(1.0E+6)
        Else
          ' calculate parameters
          Dim e0 As Double = 1.0 - n
          ' Worked example: Cx = 0.2, Cy = 0.6 gives e0 = 0.4, e1 = 0.4 and d = 0.2. That makes c0
          ' = q = 1, c1 = 0.2, c2 ≈ -0.483 and c3 ≈ 0.083.
          Dim e1 As Double = n - m
          Dim d As Double = m

          ' calculate weight
          Dim c0 As Double = 2.0 * d / e1
          Dim c1 As Double = e0 - d
          Dim c2 As Double = -d - Math.Sqrt(e0 * d)
          Dim c3 As Double = -d + Math.Sqrt(e0 * d)
          Dim q As Double = 2.0 * d / e1

          ' Example: Cx = 0.25, Cy = 0.75 gives e0 = d = 0.25, so c1 is 0 and the weight is e1 /
          ' (2d) = 0.5 / 0.5 = 1.
          If (c1 = 0.0) Then
            ' The general solution will fail because control points are degenerate
            conic = MakeConic(e1 / (2.0 * d))
          Else
            ' Continuing the first example, w0 = 0.2 / -0.483 - 1 ≈ -1.414 is rejected and w1 =
            ' 0.2 / 0.083 - 1 ≈ 1.414 is used, so MakeConic receives 1 / 1.414 ≈ 0.707. If both
            ' candidates are negative, conic stays Nothing.
            Dim w0 As Double = c0 * (c1 / c2) - q
            Dim w1 As Double = c0 * (c1 / c3) - q
            If (w0 >= 0.0) Then
              conic = Me.MakeConic(1.0 / w0)
            Else
              If (w1 >= 0.0) Then
                conic = Me.MakeConic(1.0 / w1)
              End If
            End If
          End If
        End If
      End If
      If (conic Is Nothing) Then
        ' Reached for a point on the diagonal, or when neither weight candidate was non-negative.
        Return New LineCurve(New Point3d(0, 0, 0), New Point3d(1, 1, 0)).ToNurbsCurve
      End If

      ' The test uses the original S, not the swapped m and n. Mirroring across the plane through
      ' the origin with normal (-1, 1, 0) swaps x and y. Example: Cx = 0.6, Cy = 0.2 is fitted as
      ' (0.4, 0.8) and then flipped back.
      If (S.X > S.Y) Then
        Dim xform As Transform = Transform.Mirror(New Point3d(0, 0, 0), New Vector3d(-1, 1, 0))
        conic.Transform(xform)
      End If

      Return conic
    End Function
    Protected Function MakeConic(w As Double) As Rhino.Geometry.NurbsCurve
      ' Dimension 3, rational, order 3, three points and clamped knots 0, 0, 1, 1 make a single
      ' conic span. The end points are fixed at (0,0) and (1,1). The middle point sits at (0, w)
      ' and also carries weight w.
      Dim nc_conic = New NurbsCurve(3, True, 3, 3)
      nc_conic.Points(0) = New ControlPoint(0.0, 0.0, 0.0)
      nc_conic.Points(1) = New ControlPoint(0.0, w, 0.0, w)
      nc_conic.Points(2) = New ControlPoint(1.0, 1.0, 0.0)
      nc_conic.Knots(0) = 0.0
      nc_conic.Knots(1) = 0.0
      nc_conic.Knots(2) = 1.0
      nc_conic.Knots(3) = 1.0
      Return nc_conic
    End Function

    Public Overrides Function GDI_GraphPath(reg As System.Drawing.RectangleF) As System.Drawing.PointF()
      Return CurveToPointFArray(Curve, reg)
    End Function

#End Region

#Region "Evaluation"

    Public Overrides Function ValueAt(ByVal t As Double) As Double
      ' The ends are clamped to 0 and 1 whatever the shaping point is.
      If (t <= 0.0) Then Return 0.0
      If (t >= 1.0) Then Return 1.0

      Dim delta As Double = 0.000001
      ' These shortcuts avoid fitting. A point on the diagonal gives the identity, a point on the
      ' bottom or right edge flattens the graph to 0, and a point on the left or top edge raises
      ' it to 1. The checks run in that order, so (0, 0) hits the diagonal case and returns t.
      If (Me.Cx = Me.Cy) Then Return t
      If (Me.Cy < delta OrElse Me.Cx > 1.0 - delta) Then Return 0.0
      If (Me.Cx < delta OrElse Me.Cy > 1.0 - delta) Then Return 1.0

      Return IntersectionEvaluate(Curve, t)
    End Function

#End Region

#Region "Grips and stuff"

    Protected Overrides Sub UpdateEquation()
      ' The cached curve is discarded before the new grip position is copied in.
      DestroyCurve()
      Me.Cx = MyBase.Grips.Item(0).X
      Me.Cy = MyBase.Grips.Item(0).Y
    End Sub
    Public Overrides ReadOnly Property IsValid() As Boolean
      Get
        If (Me.Cx = Me.Cy) Then Return True
        Dim delta As Double = 0.000001
        If (Me.Cy < delta OrElse Me.Cx > 1.0 - delta) Then Return False
        If (Me.Cx < delta OrElse Me.Cy > 1.0 - delta) Then Return False
        Return True
      End Get
    End Property

#End Region

#Region "IO"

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

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Stored under the keys Cx and Cy without an index.
      writer.SetDouble("Cx", Me.Cx)
      writer.SetDouble("Cy", Me.Cy)
      Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Grips are cleared first and rebuilt from the loaded values, so the single grip matches Cx
      ' and Cy.
      MyBase.ClearGrips()
      Me.Cx = reader.GetDouble("Cx")
      Me.Cy = reader.GetDouble("Cy")
      Me.CreateGrips()

      Return True
    End Function

#End Region

  End Class
End Namespace
