' Holds the shared layout state for drawing a radial tree (origin, radius scale, deepest path
' length and viewport) and maps polar (angle, offset) values to canvas points and boxes. The
' Visible overloads test points, rectangles, segments and Bezier control points against the
' viewport's visible region. The static helpers convert angles and measure point and segment
' distances.
Option Explicit On

Imports Grasshopper.GUI.Canvas

Imports System.Drawing
Imports System
Imports Grasshopper.GUI

Namespace Grasshopper.Kernel.Data
  Public Class GH_GraphicTreeDisplayArgs
#Region "Members"
    Public origin As PointF 'Absolute coordinates for drawing origin.
    ''' <summary>
    ''' An offset of 1 maps to this many canvas units, and every radial coordinate and box scales by
    ''' it.
    ''' </summary>
    Public radius As Single = 100.0F 'Absolute distance corresponding to "offset==1"
    Public maxPathLength As Integer = 0
    Public vp As Canvas.GH_Viewport

    Private Shared m_rad2deg_factor As Single = Convert.ToSingle(360 / (2 * Math.PI))

#End Region

    Public Sub SetupViewport(ByVal vport As Canvas.GH_Viewport)
      vp = vport
    End Sub
    Public Sub AdjustMaxPathLength(ByVal potential_new_length As Integer)
      maxPathLength = System.Math.Max(maxPathLength, potential_new_length)
    End Sub
    ''' <summary>
    ''' Both axes subtract from the origin, so angle 0 lies to the left and positive angles turn
    ''' upward on a y-down canvas. For example, origin (0,0), radius 100, angle 0 and offset 0.5
    ''' give x = -50.
    ''' </summary>
    Public Function RadialX(ByVal angle As Single, ByVal offset As Single) As Single
      Return Me.origin.X + Convert.ToSingle(Me.radius * offset * -Math.Cos(angle))
    End Function
    Public Function RadialY(ByVal angle As Single, ByVal offset As Single) As Single
      Return Me.origin.Y + Convert.ToSingle(Me.radius * offset * -Math.Sin(angle))
    End Function
    Public Function RadialCrd(ByVal angle As Single, ByVal offset As Single) As PointF
      Return New PointF(Me.RadialX(angle, offset), Me.RadialY(angle, offset))
    End Function
    ''' <summary>
    ''' Returns the square that bounds the circle of radius box_edge times radius about the origin,
    ''' which is the box DrawArc needs. For example, edge 0.5 and radius 100 give a 100-unit square
    ''' that starts 50 units left of and above the origin.
    ''' </summary>
    Public Function RadialBox(ByVal box_edge As Single) As RectangleF
      Dim D As Single = box_edge * Me.radius
      Return New RectangleF(Me.origin.X - D, Me.origin.Y - D, 2 * D, 2 * D)
    End Function

    Public Function Visible(ByVal pt As PointF) As Boolean
      Return vp.IsVisible(pt, 0.0F)
    End Function
    Public Function Visible(ByVal pt As PointF, ByVal radius As Single) As Boolean
      Return vp.IsVisible(pt, radius)
    End Function
    Public Function Visible(ByVal rec As RectangleF) As Boolean
      Return vp.IsVisible(rec, 0.0F)
    End Function
    Public Function Visible(ByVal rec As RectangleF, ByVal margin As Single) As Boolean
      Return vp.IsVisible(rec, margin)
    End Function
    ''' <summary>
    ''' Rejects the segment only when its bounding box lies wholly outside the visible region grown
    ''' by fuzz, so a segment that passes near a corner can still report True.
    ''' </summary>
    Public Function Visible(ByVal ptA As PointF, ByVal ptB As PointF, Optional ByVal fuzz As Single = 0.0F) As Boolean
      Dim xl, xh As Single
      If ptA.X < ptB.X Then
        xl = ptA.X : xh = ptB.X
      Else
        xl = ptB.X : xh = ptA.X
      End If

      Dim yl, yh As Single
      If ptA.Y < ptB.Y Then
        yl = ptA.Y : yh = ptB.Y
      Else
        yl = ptB.Y : yh = ptA.Y
      End If

      Dim visible_region As RectangleF = vp.VisibleRegion
      If xh < (visible_region.Left - fuzz) Then Return False
      If xl > (visible_region.Right + fuzz) Then Return False
      If yh < (visible_region.Top - fuzz) Then Return False
      If yl > (visible_region.Bottom + fuzz) Then Return False

      Return True
    End Function
    ''' <summary>
    ''' Applies the same box test to the four control points. A cubic Bezier stays inside their
    ''' hull, so a False result means the whole curve is outside.
    ''' </summary>
    Public Function Visible(ByVal P0 As PointF, ByVal P1 As PointF, ByVal P2 As PointF, ByVal P3 As PointF, Optional ByVal fuzz As Single = 0.0F) As Boolean
      Dim xl As Single = Math.Min(Math.Min(P0.X, P1.X), Math.Min(P2.X, P3.X))
      Dim xh As Single = Math.Max(Math.Max(P0.X, P1.X), Math.Max(P2.X, P3.X))
      Dim yl As Single = Math.Min(Math.Min(P0.Y, P1.Y), Math.Min(P2.Y, P3.Y))
      Dim yh As Single = Math.Max(Math.Max(P0.Y, P1.Y), Math.Max(P2.Y, P3.Y))

      Dim visible_region As RectangleF = vp.VisibleRegion
      If xh < (visible_region.Left - fuzz) Then Return False
      If xl > (visible_region.Right + fuzz) Then Return False
      If yh < (visible_region.Top - fuzz) Then Return False
      If yl > (visible_region.Bottom + fuzz) Then Return False

      Return True
    End Function

    ''' <summary>
    ''' Adds 180 degrees because RadialX and RadialY negate cosine and sine, which points every
    ''' radial opposite to the same angle in GDI+ terms.
    ''' </summary>
    Public Shared Function RemapDegrees(ByVal a As Single) As Single
      Return 180.0F + a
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
    ''' Distance from P to segment AB, where the projection parameter is clamped to [0,1] so that
    ''' points beyond an end are measured to that end. For example, A(0,0), B(10,0) and P(5,3) give
    ''' t = 0.5, Q(5,0) and a distance of 3.
    ''' </summary>
    Public Shared Function Distance(ByVal A As PointF, ByVal B As PointF, ByVal P As PointF) As Single
      Dim t As Single = ClosestPoint(A, B, P)
      If t < 0 Then t = 0
      If t > 1 Then t = 1
      Dim Q As New PointF(A.X + t * (B.X - A.X), A.Y + t * (B.Y - A.Y))
      Return Distance(P, Q)
    End Function
    Private Shared Function ClosestPoint(ByVal A As PointF, ByVal B As PointF, ByVal P As PointF) As Single
      Dim l As Single = DistanceSquared(A, B)
      ' A segment of near-zero length returns its midpoint parameter, so the division below never
      ' runs on zero.
      If l < 0.000000000001 Then Return 0.5
      Return ((A.Y - P.Y) * (A.Y - B.Y) - (A.X - P.X) * (B.X - A.X)) / l
    End Function

  End Class
End Namespace
