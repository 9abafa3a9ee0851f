' Evaluates a cubic Bezier curve from its four control points by repeated linear interpolation (de
' Casteljau). PointAt, TangentAt and AngleAt each rebuild the same three-level construction for
' the given t. They read either the final point or the direction of the last segment from it, and
' no state is kept between calls.
Imports System.Drawing


Namespace Grasshopper.GUI
Public Class EH_BezierSolver

#Region "Third Degree Curve"

    ''' <summary>
    ''' t = 0 returns P0 and t = 1 returns P3. The ByRef points are only read, never changed.
    ''' </summary>
    Public Shared Function PointAt(ByRef P0 As PointF, ByRef P1 As PointF, ByRef P2 As PointF, ByRef P3 As PointF, t As Single) As PointF
        Dim L1 As PointF = Interpolate(P0, P1, t)
        Dim L2 As PointF = Interpolate(P1, P2, t)
        Dim L3 As PointF = Interpolate(P2, P3, t)
        Dim Q1 As PointF = Interpolate(L1, L2, t)
        Dim Q2 As PointF = Interpolate(L2, L3, t)
        Return Interpolate(Q1, Q2, t)
    End Function
    ''' <summary>
    ''' The last segment Q1-&gt;Q2 points along the curve at t. It is scaled to unit length here,
    ''' or returned as zero when it has no length.
    ''' </summary>
    Public Shared Function TangentAt(ByRef P0 As PointF, ByRef P1 As PointF, ByRef P2 As PointF, ByRef P3 As PointF, t As Single) As SizeF
        Dim L1 As PointF = Interpolate(P0, P1, t)
        Dim L2 As PointF = Interpolate(P1, P2, t)
        Dim L3 As PointF = Interpolate(P2, P3, t)
        Dim Q1 As PointF = Interpolate(L1, L2, t)
        Dim Q2 As PointF = Interpolate(L2, L3, t)
        Dim dx, dy, f, le As Single

        dx = Q2.X - Q1.X
        dy = Q2.Y - Q1.Y
        le = dx * dx + dy * dy
        If le = 0 Then Return SizeF.Empty
        f = Convert.ToSingle(Math.Sqrt(le))
        f = 1 / f
        dx *= f
        dy *= f

        Return New SizeF(dx, dy)
    End Function
    ''' <summary>
    ''' Direction of Q1-&gt;Q2 in radians from Math.Atan2, between -π and π, in the drawing's axes.
    ''' A zero-length segment gives 0.
    ''' </summary>
    Public Shared Function AngleAt(ByRef P0 As PointF, ByRef P1 As PointF, ByRef P2 As PointF, ByRef P3 As PointF, t As Single) As Single
        Dim L1 As PointF = Interpolate(P0, P1, t)
        Dim L2 As PointF = Interpolate(P1, P2, t)
        Dim L3 As PointF = Interpolate(P2, P3, t)
        Dim Q1 As PointF = Interpolate(L1, L2, t)
        Dim Q2 As PointF = Interpolate(L2, L3, t)
        Dim dx, dy As Single

        dx = Q2.X - Q1.X
        dy = Q2.Y - Q1.Y

        Return Convert.ToSingle(Math.Atan2(dy, dx))
    End Function

    Private Shared Function Interpolate(ByVal A As PointF, ByVal B As PointF, t As Single) As PointF
        Return New PointF(Interpolate(A.X, B.X, t), Interpolate(A.Y, B.Y, t))
    End Function
    ''' <summary>
    ''' A t between 0 and 1 stays between A and B; values outside that range extrapolate along the
    ''' line.
    ''' </summary>
    Private Shared Function Interpolate(ByVal A As Single, ByVal B As Single, t As Single) As Single
        Return A + t * (B - A)
    End Function
#End Region

End Class
End Namespace
