' Models a graph as a conic arc from (0,0) to (1,1) shaped by one point, with Cx and Cy exposed as
' public properties that default to (0.5, 0.5). FitConic maps the point to a weight for the middle
' control point. It solves only above the diagonal and mirrors the result for points below it.
' MakeConic builds the three-point rational curve, and Curve caches it until DestroyCurve discards
' it; both UpdateEquation and Read call DestroyCurve. ValueAt and IsValid apply the same 1e-6 edge
' tolerance, so shapes that evaluate to a constant are reported invalid.
Imports GH_IO.Serialization
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel
Imports Rhino.Geometry
Imports Rhino.Runtime

Namespace Grasshopper.Kernel.Graphs
Public Class GH_ConicGraph : Inherits GH_AbstractGraph
    ''' <summary>
    ''' Cached fitted curve; Nothing means Curve must fit it again.
    ''' </summary>
    Protected m_crv As NurbsCurve
    Public Property Cx() As Double
    Public Property Cy() As Double

    Public Sub New()
        MyBase.New("Conic", "Conic curve evaluator")

        ' The default point lies on the diagonal, which gives the identity line.
        Me.Cx = 0.5
        Me.Cy = 0.5
    End Sub
    Protected Overrides Function CreateDerivedDuplicate() As GH_AbstractGraph
        Dim dup As New GH_ConicGraph

        dup.Cx = Me.Cx
        dup.Cy = Me.Cy

        Return dup
    End Function

    Protected Overrides Sub CreateGrips()
        Me.ClearGrips()
        Me.AddGrip(New GH_GraphGrip(Me.Cx, Me.Cy))
    End Sub

    Protected Sub DestroyCurve()
        If (Me.m_crv IsNot Nothing) Then
            Me.m_crv.Dispose()
            Me.m_crv = Nothing
        End If
    End Sub
    Protected Function Curve() As NurbsCurve
        ' Fits lazily, so repeated drawing and evaluation reuse one curve until the shaping point
        ' changes.
        If (Me.m_crv Is Nothing) Then Me.m_crv = Me.FitConic(New Point3d(Me.Cx, Me.Cy, 0))
        Return Me.m_crv
    End Function
    Protected Function FitConic(ByVal S As Point3d) As NurbsCurve
        Dim conic As NurbsCurve = Nothing
        Dim g1, g2, g3, g4, g5 As Double
        Dim r, v As Double
        Dim w1, w2, w3 As Double
        Dim xtmp As Transform
        Dim ps, pt As Point3d

        ' r and v are working copies, so the swap below leaves S unchanged; S is tested again
        ' later to decide on mirroring.
        r = S.X
        v = S.Y

        ' Leaving conic as Nothing here falls through to the straight-line fallback below.
        If (r = v) Then
            'If r = v the curve would be the 45 degree line, which is the straight control line.
        Else

            If r > v Then
                'If S lies below the diagonal then flip the problem.
                r = 1 - r
                v = 1 - v
            End If
            ' Example: (0.5, 1.0) has v = 1 and takes this branch instead of the formula.
            If ((r <= 0) OrElse (r >= 1) OrElse (v <= 0) OrElse (v >= 1)) Then
                'Just give me a STRAIGHT LINE!  Right 45 degree angle.
                conic = MakeConic(10 ^ 6)
            Else
                ' The F literals are exact in Single and widen to Double, so all of this
                ' arithmetic is done in Double. Worked example: r = 0.2 and v = 0.6 give g1 = 0.4,
                ' g2 = 0.4, g3 = 0.2, g4 = w3 = 1 and g5 = 0.2.
                g1 = (1.0F - v)
                g2 = v - r
                g3 = r
                g4 = (2.0F * g3) / g2
                g5 = g1 - g3

                ' w1 and w2 are -g3 minus and plus sqrt(g1·g3); for the example they are about
                ' -0.483 and 0.083.
                w1 = (-g3 - Math.Sqrt(g1 * g3))
                w2 = (-g3 + Math.Sqrt(g1 * g3))
                w3 = (2.0F * g3) / g2

                ' g5 is zero when v = 1 - r. Without this branch both rho values would equal -w3,
                ' which is negative, so the point would fall back to a line. Example: (0.25, 0.75)
                ' gives g2 / (2·g3) = 0.5 / 0.5 = 1.
                If g5 = 0.0F Then
                    'SPECIAL CASE
                    conic = MakeConic(g2 / (2.0F * g3))
                Else

                    ' For the example, rho1 ≈ 0.2 / -0.483 - 1 ≈ -1.414 and rho2 ≈ 0.2 / 0.083 - 1
                    ' ≈ 1.414, so MakeConic gets 1 / 1.414 ≈ 0.707.
                    Dim rho1 = ((g4 * (g5 / w1)) - w3)
                    Dim rho2 = ((g4 * (g5 / w2)) - w3)

                    ' The first non-negative rho wins. If both are negative, conic stays Nothing and
                    ' the straight line is returned.
                    If rho1 >= 0 Then
                        conic = MakeConic(1.0F / rho1)
                    ElseIf rho2 >= 0 Then
                        conic = MakeConic(1.0F / rho2)
                    End If
                End If
            End If
        End If

        If conic Is Nothing Then
            pt = New Point3d(0, 0, 0)
            ps = New Point3d(1, 1, 0)
            Dim ln As LineCurve = New LineCurve(pt, ps)
            Return ln.ToNurbsCurve()
        End If

        ' Uses the original S, not r and v. The mirror plane through the origin with normal (-1,
        ' 1, 0) is the diagonal y = x, so the transform swaps x and y. For example, (0.6, 0.2) is
        ' solved as (0.4, 0.8) and flipped back.
        If S.X > S.Y Then
            'FLIP THE CURVE ACROSS THE 45 LINE
            pt = New Point3d(0, 0, 0)
            xtmp = Transform.Mirror(pt, New Vector3d(-1, 1, 0))
            conic.Transform(xtmp)
        End If

        Return conic
    End Function
    Protected Function MakeConic(ByVal w As Double) As NurbsCurve
        ' Order 3 with three control points and knots 0, 0, 1, 1 is one quadratic span. The middle
        ' point lies at (0, w) with weight w, and the ends stay at (0,0) and (1,1).
        Dim conic As New NurbsCurve(3, True, 3, 3)
        conic.Points(0) = New ControlPoint(0, 0, 0)
        conic.Points(1) = New ControlPoint(0, w, 0, w)
        conic.Points(2) = New ControlPoint(1, 1, 0)

        conic.Knots(0) = 0
        conic.Knots(1) = 0
        conic.Knots(2) = 1
        conic.Knots(3) = 1

        Return conic
    End Function

    Public Overrides Function GDI_GraphPath(ByVal reg As RectangleF) As PointF()
        Return GH_AbstractGraph.CurveToPointFArray(Me.Curve(), reg)
    End Function
    Public Overrides Function ValueAt(ByVal t As Double) As Double
        ' The ends are clamped first, then the shortcuts run: diagonal gives identity, bottom or
        ' right edge gives 0, left or top edge gives 1. Only the remaining cases fit and intersect
        ' the curve.
        If (t <= 0) Then Return 0
        If (t >= 1) Then Return 1
        Dim TOL As Double = 0.000001
        If (Me.Cx = Me.Cy) Then Return t
        If (Me.Cy < TOL) OrElse (Me.Cx > (1 - TOL)) Then Return 0
        If (Me.Cx < TOL) OrElse (Me.Cy > (1 - TOL)) Then Return 1
        Return GH_AbstractGraph.IntersectionEvaluate(Me.Curve(), t)
    End Function
    Protected Overrides Sub UpdateEquation()
        ' The cache is cleared before the new grip position is copied in, so the next Curve call
        ' refits.
        Me.DestroyCurve()
        Me.Cx = Me.Grips(0).X
        Me.Cy = Me.Grips(0).Y
    End Sub

    ''' <summary>
    ''' Matches the shortcut tests in ValueAt. The diagonal is valid, and any point within 1e-6 of
    ''' the bottom, right, left or top edge is invalid.
    ''' </summary>
    Public Overrides ReadOnly Property IsValid() As Boolean
        Get
            If (Me.Cx = Me.Cy) Then Return True

            Dim TOL As Double = 0.000001
            If (Me.Cy < TOL) OrElse (Me.Cx > (1 - TOL)) Then Return False
            If (Me.Cx < TOL) OrElse (Me.Cy > (1 - TOL)) Then Return False
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property GraphTypeID() As Guid
        Get
            Return New Guid("{C6FB0727-30DA-47ff-AC6A-692624676835}")
        End Get
    End Property
    Public Overrides ReadOnly Property Icon_16x16() As Image
        Get
            Return My.Resources.Res_ContextMenu.Graph_Conic_16x16
        End Get
    End Property

    Public Overrides Function Write(ByVal writer As GH_IWriter) As Boolean
        writer.SetDouble("Cx", Cx)
        writer.SetDouble("Cy", Cy)
        Return True
    End Function
    Public Overrides Function Read(ByVal reader As GH_IReader) As Boolean
        ' Clears the grips and the cached curve before loading, then rebuilds the grip from the
        ' new values.
        Me.ClearGrips()
        Me.DestroyCurve()

        Cx = reader.GetDouble("Cx")
        Cy = reader.GetDouble("Cy")

        Me.CreateGrips()
        Return True
    End Function

End Class
End Namespace
