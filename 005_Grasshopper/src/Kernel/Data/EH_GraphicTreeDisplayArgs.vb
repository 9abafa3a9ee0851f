' Holds the shared settings for radial tree drawing (origin, radius, deepest path length and
' viewport) and converts branch angle/offset pairs into canvas points and circle boxes. Offsets
' are fractions of radius, so offset 1 lands on the outer circle. The Visible overloads test
' points, rectangles, segments and Bezier control hulls against the viewport, so vp has to be set
' through SetupViewport before any of them is used.
Imports System
Imports System.Drawing

Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Data


#Region "Params"
  Public Class EH_GraphicTreeDisplayArgs
    Public origin As System.Drawing.PointF
    Public radius As Single = 100.0F
    Public maxPathLength As Integer = 0
    Public vp As Grasshopper.GUI.Canvas.EH_Viewport

    ''' <summary>
    ''' Degrees per radian, computed once.
    ''' </summary>
    Private Shared m_rad2deg_factor As Single = Convert.ToSingle(180.0 / Math.PI)
    ''' <summary>
    ''' Adds 180 degrees because RadialX and RadialY negate cosine and sine, which turns angle a
    ''' toward a + 180 on screen.
    ''' </summary>
    Public Shared Function RemapDegrees(ByVal a As Single) As Single
      Return 180 + a
    End Function
    Public Shared Function RadToDeg(ByVal a As Single) As Single
      Return a * m_rad2deg_factor
    End Function
    Public Shared Function DistanceSquared(ByVal A As PointF, ByVal B As PointF) As Single
      Return (A.X - B.X) * (A.X - B.X) + (A.Y - B.Y) * (A.Y - B.Y)
    End Function
    Public Shared Function Distance(ByVal A As PointF, ByVal B As PointF) As Single
      Return Convert.ToSingle(Math.Sqrt(DistanceSquared(A, B)))
    End Function
    ''' <summary>
    ''' Measures the distance from P to the segment AB rather than to the infinite line. The
    ''' parameter is clamped to 0..1, so points beyond an end measure to that end point.
    ''' </summary>
    Public Shared Function Distance(ByVal A As PointF, ByVal B As PointF, ByVal P As PointF) As Single
      Dim t As Single = ClosestPoint(A, B, P)
      If t < 0.0F Then t = 0.0F
      If t > 1.0F Then t = 1.0F
      Dim X As PointF = New PointF(A.X + t * (B.X - A.X), A.Y + t * (B.Y - A.Y))
      Return Distance(P, X)
    End Function
    Private Shared Function ClosestPoint(ByVal A As PointF, ByVal B As PointF, ByVal P As PointF) As Single
      Dim L As Single = DistanceSquared(A, B)
      ' A segment shorter than about 1e-6 yields parameter 0.5, its midpoint, instead of dividing
      ' by a near-zero squared length.
      If L < 0.000000000001 Then Return 0.5F

      Return ((A.Y - P.Y) * (A.Y - B.Y) - (A.X - P.X) * (B.X - A.X)) / L
    End Function
    Public Sub SetupViewport(ByVal vport As EH_Viewport)
      vp = vport
    End Sub

    ''' <summary>
    ''' Only ever raises the stored value.
    ''' </summary>
    Public Sub AdjustMaxPathLength(ByVal potential_new_length As Integer)
      maxPathLength = Math.Max(maxPathLength, potential_new_length)
    End Sub

    ''' <summary>
    ''' Example: origin (0, 0), radius 100, angle 0 and offset 0.5 give (-50, 0). Angle pi/2 gives
    ''' (0, -50), which is above the origin because screen Y points down.
    ''' </summary>
    Public Function RadialX(ByVal angle As Single, ByVal offset As Single) As Single
      Return origin.X + Convert.ToSingle(radius * offset * -Math.Cos(angle))
    End Function
    Public Function RadialY(ByVal angle As Single, ByVal offset As Single) As Single
      Return origin.Y + Convert.ToSingle(radius * offset * -Math.Sin(angle))
    End Function
    Public Function RadialCrd(ByVal angle As Single, ByVal offset As Single) As PointF
      Dim result As New PointF(RadialX(angle, offset), RadialY(angle, offset))
      Return result
    End Function
    ''' <summary>
    ''' Returns the square bounding the circle of radius box_edge * radius around origin, which is
    ''' the form GDI+ arc calls take.
    ''' </summary>
    Public Function RadialBox(ByVal box_edge As Single) As RectangleF
      Dim box_e As Single = box_edge * radius
      Dim box_r As New RectangleF(origin.X - box_e, origin.Y - box_e, 2.0F * box_e, 2.0F * box_e)
      Return box_r
    End Function

    Public Function Visible(ByVal pt As PointF) As Boolean
      Dim margin As Single = 0.0F
      Return vp.IsVisible(pt, margin)
    End Function
    Public Function Visible(ByVal pt As PointF, ByVal radius As Single) As Boolean
      Return vp.IsVisible(pt, radius)
    End Function
    Public Function Visible(ByVal rec As RectangleF) As Boolean
      Dim margin As Single = 0.0F
      Return vp.IsVisible(rec, margin)
    End Function
    Public Function Visible(ByVal rec As RectangleF, ByVal margin As Single) As Boolean
      Return vp.IsVisible(rec, margin)
    End Function

    ''' <summary>
    ''' Conservative test: it reports visible when the segment's bounding box, widened by fuzz,
    ''' overlaps the visible region, even if the segment itself misses that region.
    ''' </summary>
    Public Function Visible(ByVal ptA As PointF, ByVal ptB As PointF, Optional ByVal fuzz As Single = 0.0F) As Boolean
      Dim ll_x, rr_x, ll_y, rr_y As Single
      If ptA.X < ptB.X Then
        ll_x = ptA.X
        rr_x = ptB.X
      Else
        ll_x = ptB.X
        rr_x = ptA.X
      End If
      If ptA.Y < ptB.Y Then
        ll_y = ptA.Y
        rr_y = ptB.Y
      Else
        ll_y = ptB.Y
        rr_y = ptA.Y
      End If
      Dim R As RectangleF = vp.VisibleRegion
      If rr_x < (R.Left - fuzz) Then Return False
      If ll_x > (R.Right + fuzz) Then Return False
      If rr_y < (R.Top - fuzz) Then Return False
      If ll_y > (R.Bottom + fuzz) Then Return False
      Return True
    End Function

    ''' <summary>
    ''' A cubic Bezier lies inside the hull of its control points, so an overlap between their
    ''' bounding box and the widened visible region is necessary for the curve to show.
    ''' </summary>
    Public Function Visible(ByVal P0 As PointF, ByVal P1 As PointF, _
     ByVal P2 As PointF, ByVal P3 As PointF, Optional ByVal fuzz As Single = 0.0F) As Boolean
      Dim ll_x As Single = Math.Min(Math.Min(P0.X, P1.X), Math.Min(P2.X, P3.X))
      Dim rr_x As Single = Math.Max(Math.Max(P0.X, P1.X), Math.Max(P2.X, P3.X))
      Dim ll_y As Single = Math.Min(Math.Min(P0.Y, P1.Y), Math.Min(P2.Y, P3.Y))
      Dim rr_y As Single = Math.Max(Math.Max(P0.Y, P1.Y), Math.Max(P2.Y, P3.Y))

      Dim R As RectangleF = vp.VisibleRegion
      If rr_x < (R.Left - fuzz) Then Return False
      If ll_x > (R.Right + fuzz) Then Return False
      If rr_y < (R.Top - fuzz) Then Return False
      If ll_y > (R.Bottom + fuzz) Then Return False
      Return True
    End Function
  End Class
#End Region

End Namespace
