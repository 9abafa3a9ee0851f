' Draws a colour cube in oblique projection, with a movable slice and a pivot marker, and maps
' mouse positions on it back to colours. The constructor works everything out from the bounding
' box, the colour space and a four-component colour. It sets eight corner points and two floor
' shadow points, places the slice rectangle along the depth axis using one channel, and places the
' pivot inside the slice using the other two. ColorAtSlice resolves the two in-plane channels and
' ColorAtRail the depth channel; each returns a new colour and keeps the other channels. All
' fields are set only in the constructor, so a changed colour needs a new instance, and RenderAll
' layers the drawing steps from back to front.
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel.Geometry
Imports Grasshopper.GUI.Base
Imports Rhino.Display
Imports Point4d = Rhino.Geometry.Point4d

Imports sd = System.Drawing
Imports grf = Grasshopper.GUI.Gradient


Namespace Grasshopper.GUI.Base
  ''' <summary>
  ''' W is always used as alpha. For RGB, X, Y and Z are drawn as red, green and blue; for HSV, X is
  ''' the hue used for depth, and Y and Z set the horizontal and vertical pivot position.
  ''' </summary>
  Public Class GH_ColourCube
    ''' <summary>
    ''' Each back corner is its front corner moved right and up by q, a quarter of the box width,
    ''' which gives the oblique depth.
    ''' </summary>
    Private m_c0 As Point ' bottom left
    Private m_c1 As Point ' bottom right
    Private m_c2 As Point ' back bottom right
    Private m_c3 As Point ' back bottom left
    Private m_c4 As Point ' top left
    Private m_c5 As Point ' top right
    Private m_c6 As Point ' back top right
    Private m_c7 As Point ' back top left

    ''' <summary>
    ''' Floor points of the drop shadow polygon, exposed as S1 and S2.
    ''' </summary>
    Private m_s1 As Point
    Private m_s2 As Point

    Private m_slice As Rectangle
    Private m_pivot As Point

    Private m_space As GH_ColourSpace
    Private m_color As Point4d

    Public Sub New(box As Rectangle, space As GH_ColourSpace, color As Point4d)
      m_space = space
      m_color = color

      ' Example: a box 200 wide gives q = 50, so the front face is 150 wide and the back face sits
      ' 50 right and 50 up.
      Dim q As Integer = Convert.ToInt32(box.Width * 0.25)

      m_c0 = New Point(box.Left, box.Bottom)
      m_c1 = New Point(box.Right - q, box.Bottom)
      m_c2 = New Point(box.Right, box.Bottom - q)
      m_c3 = New Point(box.Left + q, box.Bottom - q)
      m_c4 = New Point(box.Left, box.Top + q)
      m_c5 = New Point(box.Right - q, box.Top + q)
      m_c6 = New Point(box.Right, box.Top)
      m_c7 = New Point(box.Left + q, box.Top)

      ' With w = 150, s1 is at (C0.X + 108, C0.Y - 25) and s2 is at (C0.X + 133, C0.Y - 50).
      ' Because w is three quarters of the box width, h2 comes out about equal to q, so s2 lies
      ' near the back-face floor level.
      Dim w As Integer = C1.X - C0.X
      Dim w1 As Integer = Convert.ToInt32(w * 0.7222222222222222)
      Dim w2 As Integer = Convert.ToInt32(w * 0.8888888888888888)
      Dim h1 As Integer = Convert.ToInt32(w * 0.16666666666666666)
      Dim h2 As Integer = Convert.ToInt32(w * 0.3333333333333333)
      m_s1 = New Point(C0.X + w1, C0.Y - h1)
      m_s2 = New Point(C0.X + w2, C0.Y - h2)

      Select Case space
        Case GH_ColourSpace.RGB
          ' Blue moves the slice from the front face (0) to the back face (1): Z = 0.4 with q = 50
          ' shifts it 20 right and 20 up. In the pivot, green runs left to right and red runs
          ' bottom to top; with slice left 10, width 150 and Y = 0.4, the pivot X is 70.
          Dim z As Integer = Convert.ToInt32(m_color.Z * q)
          m_slice = New Rectangle(C4.X + z, C4.Y - z, C1.X - C0.X, C0.Y - C4.Y)
          m_pivot = New Point(Convert.ToInt32(Me.Slice.Left + (m_color.Y * Me.Slice.Width)), Convert.ToInt32(Me.Slice.Bottom - (m_color.X * Me.Slice.Height)))
        Case GH_ColourSpace.HSV
          ' Hue sets the depth. Saturation is measured from the right edge, so Y = 1 sits at the
          ' left; value rises from the bottom. Any other space leaves the slice and pivot at their
          ' default empty values.
          Dim x As Integer = Convert.ToInt32(m_color.X * q)
          m_slice = New Rectangle(C4.X + x, C4.Y - x, C1.X - C0.X, C0.Y - C4.Y)
          m_pivot = New Point(Convert.ToInt32(Me.Slice.Right - (m_color.Y * Me.Slice.Width)), Convert.ToInt32(Me.Slice.Bottom - (m_color.Z * Me.Slice.Height)))
      End Select

    End Sub

    Public ReadOnly Property C0 As Point
      Get
        Return m_c0
      End Get
    End Property
    Public ReadOnly Property C1 As Point
      Get
        Return m_c1
      End Get
    End Property
    Public ReadOnly Property C2 As Point
      Get
        Return m_c2
      End Get
    End Property
    Public ReadOnly Property C3 As Point
      Get
        Return m_c3
      End Get
    End Property
    Public ReadOnly Property C4 As Point
      Get
        Return m_c4
      End Get
    End Property
    Public ReadOnly Property C5 As Point
      Get
        Return m_c5
      End Get
    End Property
    Public ReadOnly Property C6 As Point
      Get
        Return m_c6
      End Get
    End Property
    Public ReadOnly Property C7 As Point
      Get
        Return m_c7
      End Get
    End Property
    ''' <summary>
    ''' Each face property builds a new path on every call, and the caller must dispose it.
    ''' </summary>
    Public ReadOnly Property BottomFace As GraphicsPath
      Get
        Dim path As New GraphicsPath
        path.AddLines(New Point() {m_c0, m_c1, m_c2, m_c3})
        path.CloseFigure()
        Return path
      End Get
    End Property
    Public ReadOnly Property LeftFace As GraphicsPath
      Get
        Dim path As New GraphicsPath
        path.AddLines(New Point() {m_c0, m_c3, m_c7, m_c4})
        path.CloseFigure()
        Return path
      End Get
    End Property
    Public ReadOnly Property BackFace As GraphicsPath
      Get
        Dim path As New GraphicsPath
        path.AddLines(New Point() {m_c3, m_c2, m_c6, m_c7})
        path.CloseFigure()
        Return path
      End Get
    End Property
    ''' <summary>
    ''' The outer outline of the projected cube; C3 and C5 fall inside it and are left out.
    ''' </summary>
    Public ReadOnly Property Silhouette As GraphicsPath
      Get
        Dim path As New GraphicsPath
        path.AddLines(New Point() {Me.C0, Me.C1, Me.C2, Me.C6, Me.C7, Me.C4})
        path.CloseFigure()
        Return path
      End Get
    End Property
    Public ReadOnly Property [Slice] As Rectangle
      Get
        Return m_slice
      End Get
    End Property
    Public ReadOnly Property Pivot As Point
      Get
        Return m_pivot
      End Get
    End Property
    ''' <summary>
    ''' A square hung outside the slice's bottom-right corner: 9 pixels while the slice is at most
    ''' 150 wide, otherwise UiAdjust(9).
    ''' </summary>
    Public ReadOnly Property Grip As Rectangle
      Get
        Dim g As Integer
        If m_slice.Width <= 150 Then
          g = 9
        Else
          g = Global_Proc.UiAdjust(9)
        End If
        Return New Rectangle(Me.Slice.Right, Me.Slice.Bottom, g, g)
      End Get
    End Property

    ''' <summary>
    ''' S0 to S4 run from the front bottom-left corner along the floor through s1 and s2, then up to
    ''' the back top-left and front top-left corners, outlining the drop shadow.
    ''' </summary>
    Public ReadOnly Property S0 As Point
      Get
        Return m_c0
      End Get
    End Property
    Public ReadOnly Property S1 As Point
      Get
        Return m_s1
      End Get
    End Property
    Public ReadOnly Property S2 As Point
      Get
        Return m_s2
      End Get
    End Property
    Public ReadOnly Property S3 As Point
      Get
        Return m_c7
      End Get
    End Property
    Public ReadOnly Property S4 As Point
      Get
        Return m_c4
      End Get
    End Property
    Public ReadOnly Property Shadow As GraphicsPath
      Get
        Dim path As New GraphicsPath
        path.AddLines(New Point() {Me.S0, Me.S1, Me.S2, Me.S3, Me.S4})
        path.CloseFigure()
        Return path
      End Get
    End Property
    ''' <summary>
    ''' One fifth of the front face width, so a 150-wide face gives 30.
    ''' </summary>
    Private ReadOnly Property EdgeShadowSize As Single
      Get
        Return 0.2F * (Me.C1.X - Me.C0.X)
      End Get
    End Property
    ''' <summary>
    ''' Each edge shadow is a hexagon around one hidden cube edge. Elements 0 and 3 must be the
    ''' edge's endpoints, because EdgeShadowGradient takes its direction from them.
    ''' </summary>
    Private ReadOnly Property ShadowEdge0 As PointF()
      Get
        Dim dx As Single = EdgeShadowSize
        Return New PointF() {Me.C0, New PointF(Me.C0.X + dx, Me.C0.Y), New PointF(Me.C3.X + dx, Me.C3.Y),
                 Me.C3, New PointF(Me.C3.X, Me.C3.Y - dx), New PointF(Me.C0.X, Me.C0.Y - dx)}
      End Get
    End Property
    Private ReadOnly Property ShadowEdge1 As PointF()
      Get
        Dim dx As Single = EdgeShadowSize
        Return New PointF() {Me.C3, New PointF(Me.C3.X - dx, Me.C3.Y + dx), New PointF(Me.C2.X - dx, Me.C2.Y + dx),
                 Me.C2, New PointF(Me.C2.X, Me.C2.Y - dx), New PointF(Me.C3.X, Me.C3.Y - dx)}
      End Get
    End Property
    Private ReadOnly Property ShadowEdge2 As PointF()
      Get
        Dim dx As Single = EdgeShadowSize
        Return New PointF() {Me.C3, New PointF(Me.C3.X + dx, Me.C3.Y), New PointF(Me.C7.X + dx, Me.C7.Y),
                 Me.C7, New PointF(Me.C7.X - dx, Me.C7.Y + dx), New PointF(Me.C3.X - dx, Me.C3.Y + dx)}
      End Get
    End Property
    Private ReadOnly Property ShadowEdgeSliceBottom As PointF()
      Get
        Dim dx As Single = EdgeShadowSize
        Dim pts(5) As PointF
        Dim p0 As New Point(Me.Slice.Left, Me.Slice.Bottom)
        Dim p1 As New Point(Me.Slice.Right, Me.Slice.Bottom)

        ' Caps the down-left offset at the slice's distance from the front face, so the shadow
        ' does not extend in front of the cube; at depth 0 the offset is 0.
        Dim ddx As Single = Math.Min(dx, p0.X - Me.C0.X)
        pts(0) = p0
        pts(1) = New PointF(p0.X - ddx, p0.Y + ddx)
        pts(2) = New PointF(p1.X - ddx, p1.Y + ddx)
        pts(3) = p1
        pts(4) = New PointF(p1.X, p1.Y - dx)
        pts(5) = New PointF(p0.X, p0.Y - dx)
        Return pts
      End Get
    End Property
    Private ReadOnly Property ShadowEdgeSliceLeft As PointF()
      Get
        Dim dx As Single = EdgeShadowSize
        Dim pts(5) As PointF
        Dim p0 As New Point(Me.Slice.Left, Me.Slice.Bottom)
        Dim p1 As New Point(Me.Slice.Left, Me.Slice.Top)

        ' Same cap as the bottom edge, applied only to the down-left points.
        Dim ddx As Single = Math.Min(dx, p0.X - Me.C0.X)

        pts(0) = p0
        pts(1) = New PointF(p0.X + dx, p0.Y)
        pts(2) = New PointF(p1.X + dx, p1.Y)
        pts(3) = p1
        pts(4) = New PointF(p1.X - ddx, p1.Y + ddx)
        pts(5) = New PointF(p0.X - ddx, p0.Y + ddx)
        Return pts
      End Get
    End Property

    ''' <summary>
    ''' Example: slice X = 10, width 150 and pt.X = 85 give u = 0.5. Points outside the slice clamp
    ''' to its nearest edge, and v is measured from the top, hence the 1 - v terms below.
    ''' </summary>
    Public Function ColorAtSlice(pt As PointF) As Point4d

      Dim u As Double = (pt.X - Me.Slice.X) / Me.Slice.Width
      Dim v As Double = (pt.Y - Me.Slice.Y) / Me.Slice.Height

      If u < 0 Then u = 0
      If u > 1 Then u = 1
      If v < 0 Then v = 0
      If v > 1 Then v = 1

      Select Case m_space
        Case GH_ColourSpace.RGB
          Return New Point4d(1.0 - v, u, m_color.Z, m_color.W)

        Case GH_ColourSpace.HSV
          Return New Point4d(m_color.X, 1.0 - u, 1.0 - v, m_color.W)

        Case Else
          Return m_color

      End Select

    End Function
    ''' <summary>
    ''' The rail is the front-to-back bottom-right edge along which the slice travels. The clamped
    ''' parameter of the closest point becomes blue for RGB or hue for HSV.
    ''' </summary>
    Public Function ColorAtRail(pt As PointF) As Point4d
      Dim rail As New Line2(Me.C1.X, Me.C1.Y, Me.C2.X, Me.C2.Y)
      Dim v As Double = rail.ClosestPoint(pt.X, pt.Y)

      If v < 0 Then v = 0
      If v > 1 Then v = 1

      Select Case m_space
        Case GH_ColourSpace.RGB
          Return New Point4d(m_color.X, m_color.Y, v, m_color.W)

        Case GH_ColourSpace.HSV
          Return New Point4d(v, m_color.Y, m_color.Z, m_color.W)

        Case Else
          Return m_color

      End Select
    End Function

    ''' <summary>
    ''' Order matters: faces, floor shadow and hidden edges come first, then the slice and its
    ''' shadows, then the grip, front edges and outline, and the pivot last so nothing covers it.
    ''' </summary>
    Public Sub RenderAll(G As Graphics)
      RenderBackFaces(G)
      RenderDropShadow(G)
      RenderBackEdges(G)
      RenderEdgeShadows(G)
      RenderSlice(G)
      RenderSliceEdgeShadows(G)
      RenderSliceDropShadow(G)
      RenderSliceSilhouetteEdges(G)
      RenderGrip(G)
      RenderForeEdges(G)
      RenderSilhouetteEdges(G)
      RenderPivot(G)
    End Sub
    ''' <summary>
    ''' The translucent 3-pixel outline is drawn before the fill, so the fill hides its inner half
    ''' and leaves a soft halo outside.
    ''' </summary>
    Public Sub RenderBackFaces(G As Graphics)
      G.SmoothingMode = SmoothingMode.HighQuality
      Dim backBrush As New SolidBrush(Color.FromArgb(255, 250, 250, 220))
      Dim silPen As New Pen(Color.FromArgb(20, Color.Black), 3)
      silPen.LineJoin = LineJoin.Round

      Dim silhoutte = Me.Silhouette
      G.DrawPath(silPen, silhoutte)
      G.FillPath(backBrush, silhoutte)

      silhoutte.Dispose()
      silPen.Dispose()
      backBrush.Dispose()
    End Sub
    Public Sub RenderBackEdges(G As Graphics)
      Dim backPen As New Pen(Color.FromArgb(60, Color.Black), 1)
      backPen.DashPattern = New Single() {2, 2}
      ' Axis-aligned lines are drawn without antialiasing so they stay crisp on whole pixels; only
      ' the diagonal uses HighQuality. The edge methods below follow the same pattern.
      G.SmoothingMode = SmoothingMode.None
      G.DrawLine(backPen, Me.C3, Me.C2)
      G.DrawLine(backPen, Me.C3, Me.C7)
      G.SmoothingMode = SmoothingMode.HighQuality
      G.DrawLine(backPen, Me.C3, Me.C0)
      backPen.Dispose()
    End Sub
    Public Sub RenderForeEdges(G As Graphics)
      Dim edgePen As New Pen(Color.FromArgb(40, Color.Black), 1)
      G.SmoothingMode = SmoothingMode.None
      G.DrawLine(edgePen, Me.C1, Me.C5)
      G.DrawLine(edgePen, Me.C4, Me.C5)
      G.SmoothingMode = SmoothingMode.HighQuality
      G.DrawLine(edgePen, Me.C5, Me.C6)
      edgePen.Dispose()
    End Sub
    Public Sub RenderSilhouetteEdges(G As Graphics)
      Dim edgePen As New Pen(Color.FromArgb(255, Color.Black), 1)
      G.SmoothingMode = SmoothingMode.None
      G.DrawLine(edgePen, Me.C0, Me.C1)
      G.DrawLine(edgePen, Me.C2, Me.C6)
      G.DrawLine(edgePen, Me.C6, Me.C7)
      G.DrawLine(edgePen, Me.C4, Me.C0)
      G.SmoothingMode = SmoothingMode.HighQuality
      G.DrawLine(edgePen, Me.C1, Me.C2)
      G.DrawLine(edgePen, Me.C7, Me.C4)
      edgePen.Dispose()
    End Sub

    Public Sub RenderDropShadow(G As Graphics)
      Dim shadowPath As GraphicsPath = Me.Shadow()
      Dim box As RectangleF = Rectangle.FromLTRB(Me.C0.X, Me.C0.Y, Me.C6.X, Me.C6.Y)
      ' A horizontal gradient across the cube's bounding box; TileFlipXY mirrors it beyond the box
      ' instead of restarting it.
      Dim bshadow As New LinearGradientBrush(box, Color.FromArgb(50, 10, 10, 115), Color.FromArgb(20, 10, 10, 115), LinearGradientMode.Horizontal)
      bshadow.WrapMode = WrapMode.TileFlipXY
      G.SmoothingMode = SmoothingMode.HighQuality
      G.FillPath(bshadow, shadowPath)
      bshadow.Dispose()
      shadowPath.Dispose()
    End Sub
    Public Sub RenderEdgeShadows(G As Graphics)
      Dim pts As PointF() = Me.ShadowEdge0
      Dim bshadow As System.Drawing.Brush = EdgeShadowGradient(pts, 1.0)
      G.FillPolygon(bshadow, pts)
      bshadow.Dispose()

      pts = Me.ShadowEdge1
      bshadow = EdgeShadowGradient(pts, 1.0)
      G.FillPolygon(bshadow, pts)
      bshadow.Dispose()

      pts = Me.ShadowEdge2
      bshadow = EdgeShadowGradient(pts, 1.0)
      G.FillPolygon(bshadow, pts)
      bshadow.Dispose()
    End Sub
    ''' <summary>
    ''' The gradient axis is perpendicular to the edge pts(0)→pts(3) and reaches 0.75 ×
    ''' EdgeShadowSize to each side of pts(0). The blend peaks at its middle, so the shadow is
    ''' darkest on the edge line and fades both ways. Peak alpha is alpha × 25, clipped: 1.0 gives
    ''' 25 and 0.4 gives 10.
    ''' </summary>
    Private Function EdgeShadowGradient(pts As PointF(), alpha As Double) As Brush

      Dim v As New Vec2(pts(3).X - pts(0).X, pts(3).Y - pts(0).Y)
      v.Unitize()
      v *= (0.75 * Me.EdgeShadowSize)
      v = v.CreatePerpendicular()

      Dim x0 As Single = Convert.ToSingle(pts(0).X - v.x)
      Dim y0 As Single = Convert.ToSingle(pts(0).Y + v.y)

      Dim x1 As Single = Convert.ToSingle(pts(0).X + v.x)
      Dim y1 As Single = Convert.ToSingle(pts(0).Y - v.y)

      Dim bshadow As New LinearGradientBrush(New PointF(x0, y0), New PointF(x1, y1),
                                              Color.FromArgb(0, 0, 0, 0), Color.FromArgb(Clip(alpha * 25.0), 0, 0, 0))
      bshadow.WrapMode = WrapMode.TileFlipXY
      Dim b As New Blend(11)
      b.Positions = New Single() {0.0F, 0.1F, 0.2F, 0.3F, 0.4F, 0.5F, 0.6F, 0.7F, 0.8F, 0.9F, 1.0F}
      b.Factors = New Single() {0.0F, 0.01F, 0.05F, 0.1F, 0.3F, 1.0F, 0.3F, 0.1F, 0.05F, 0.01F, 0.0F}
      bshadow.Blend = b
      Return bshadow

    End Function

    Public Sub RenderSlice(G As Graphics)
      G.SmoothingMode = SmoothingMode.None

      ' check if we need to add a tranparent background.
      If m_color.W < 1 Then
        Dim bclear As New SolidBrush(Color.FromArgb(80, Color.White))
        G.FillRectangle(bclear, Me.Slice)
        bclear.Dispose()
      End If

      Select Case m_space
        Case GH_ColourSpace.RGB

          ' The corners pair with Color0 to Color3: bottom-left has no red or green, bottom-right
          ' full green, top-right full red and green, and top-left full red, all with the current
          ' blue and alpha. The centre takes their average so the interior blends between them.
          Dim A As New Point(Me.Slice.Left, Me.Slice.Bottom)
          Dim B As New Point(Me.Slice.Right, Me.Slice.Bottom)
          Dim C As New Point(Me.Slice.Right, Me.Slice.Top)
          Dim D As New Point(Me.Slice.Left, Me.Slice.Top)
          Dim intersect As New Point((Me.Slice.Left + Me.Slice.Right) \ 2, (Me.Slice.Top + Me.Slice.Bottom) \ 2)

          Dim col0 As System.Drawing.Color = Me.Color0
          Dim col1 As System.Drawing.Color = Me.Color1
          Dim col2 As System.Drawing.Color = Me.Color2
          Dim col3 As System.Drawing.Color = Me.Color3
          Dim ccen As sd.Color = Me.Average(col0, col1, col2, col3)

          Dim bfill As New PathGradientBrush({A, B, C, D})
          bfill.SurroundColors = New Color() {col0, col1, col2, col3}
          bfill.CenterPoint = intersect
          bfill.CenterColor = ccen
          G.FillRectangle(bfill, Me.Slice)
          bfill.Dispose()

        Case GH_ColourSpace.HSV

          ' The horizontal pass runs from the pure hue on the left to white on the right. The
          ' vertical overlay runs from transparent at the top to black at the bottom, darkening
          ' towards the bottom.
          Dim bhsv As New LinearGradientBrush(Me.Slice, Me.Color3, Me.Color2, LinearGradientMode.Horizontal)
          Dim bblk As New LinearGradientBrush(Me.Slice, Color.FromArgb(0, Color.Black), Me.Color0, LinearGradientMode.Vertical)
          G.FillRectangle(bhsv, Me.Slice)
          G.FillRectangle(bblk, Me.Slice)
          bhsv.Dispose()
          bblk.Dispose()

      End Select

    End Sub
    Public Sub RenderPivot(G As Graphics)
      ' Four 2×5 bars around the pivot leave a gap in the middle, so the colour under the pivot
      ' stays visible.
      Dim rectT As New Rectangle(Pivot.X - 1, Pivot.Y - 8, 2, 5)
      Dim rectL As New Rectangle(Pivot.X - 8, Pivot.Y - 1, 5, 2)
      Dim rectB As New Rectangle(Pivot.X - 1, Pivot.Y + 3, 2, 5)
      Dim rectR As New Rectangle(Pivot.X + 3, Pivot.Y - 1, 5, 2)

      ' Graphics.Transform returns a copy, so disposing it is fine. When the first matrix element
      ' is 1, smoothing is turned off so the bars land on whole pixels; otherwise they are
      ' antialiased.
      Dim xform As Matrix = G.Transform
      If xform.Elements(0) = 1.0F Then
        G.SmoothingMode = SmoothingMode.None
      Else
        G.SmoothingMode = SmoothingMode.HighQuality
      End If
      xform.Dispose()

      G.FillRectangle(Brushes.White, rectT)
      G.FillRectangle(Brushes.White, rectL)
      G.FillRectangle(Brushes.White, rectB)
      G.FillRectangle(Brushes.White, rectR)

      G.DrawRectangle(Pens.Black, rectT)
      G.DrawRectangle(Pens.Black, rectL)
      G.DrawRectangle(Pens.Black, rectB)
      G.DrawRectangle(Pens.Black, rectR)
    End Sub
    Public Sub RenderGrip(G As Graphics)
      Dim gripRect As Rectangle = Me.Grip
      G.SmoothingMode = SmoothingMode.None
      G.FillRectangle(Brushes.White, gripRect)
      ' Fills the upper-right triangle of the grip grey over the white square.
      G.FillPolygon(Brushes.Gray, New PointF() {New PointF(gripRect.X, gripRect.Y), New PointF(gripRect.Right, gripRect.Y), New PointF(gripRect.Right, gripRect.Bottom)})
      G.DrawRectangle(Pens.Black, gripRect)
    End Sub

    Public Sub RenderSliceEdgeShadows(G As Graphics)
      Dim pts As PointF() = Me.ShadowEdgeSliceBottom
      ' Passing W as alpha makes the slice edge shadows fade as the slice becomes transparent.
      Dim bshadow As System.Drawing.Brush = EdgeShadowGradient(pts, m_color.W)
      G.FillPolygon(bshadow, pts)
      bshadow.Dispose()

      pts = Me.ShadowEdgeSliceLeft
      bshadow = EdgeShadowGradient(pts, m_color.W)
      G.FillPolygon(bshadow, pts)
      bshadow.Dispose()
    End Sub
    Public Sub RenderSliceDropShadow(G As Graphics)
      G.SmoothingMode = SmoothingMode.HighQuality

      ' The depth is the same channel the constructor used to offset the slice.
      Dim depth As Double = If(m_space = GH_ColourSpace.HSV, m_color.X, m_color.Z)
      Dim shadowPath As New GraphicsPath()
      Dim p0 As New Point(Me.Slice.Left, Me.Slice.Bottom)
      ' p1 lies on the slice's bottom edge, offset right by the horizontal gap between S3 and S2.
      Dim p1 As New Point(Me.Slice.Left + (Me.S2.X - Me.S3.X), Me.Slice.Bottom)
      Dim p2 As New Point(Me.Slice.Left, Me.Slice.Top)

      ' For shallow depths, the shadow is cut where the floor shadow edge S0→S1 crosses the
      ' slice's bottom line. A vertical line from that point (100 pixels only sets its direction)
      ' meets p1→p2 to give the top of the cut. If either intersection is not a single point, the
      ' path stays empty and nothing is filled.
      If (depth < 0.5) Then
        Dim u As Double = Nothing
        Dim x0 As New Line2(Me.Slice.Left, Me.Slice.Bottom, Me.Slice.Right, Me.Slice.Bottom)
        Dim x1 As New Line2(Me.S0.X, Me.S0.Y, Me.S1.X, Me.S1.Y)
        Dim x2 As New Line2(p1.X, p1.Y, p2.X, p2.Y)
        If (Line2.Intersect(x1, x0, u) = LineX.Point) Then
          Dim pt As Node2 = x1.PointAt(u)
          Dim xx As New Line2(pt.x, pt.y, pt.x, pt.y - 100)
          Dim v As Double = Nothing
          If (Line2.Intersect(xx, x2, v) = LineX.Point) Then
            Dim pt2 As Node2 = xx.PointAt(v)
            shadowPath.AddLines({p0, New Point(Convert.ToInt32(pt.x), Me.Slice.Bottom), New Point(Convert.ToInt32(pt.x), Convert.ToInt32(pt2.y)), p2})
          End If
        End If
      Else
        shadowPath.AddLines({p0, p1, p2})
      End If

      Dim box As RectangleF = Rectangle.FromLTRB(Me.C0.X, Me.C0.Y, Me.C6.X, Me.C6.Y)
      ' The gradient ends get alpha 10 + 30W and 10 + 10W, so an opaque colour gives 40 and 20,
      ' and a fully transparent one gives 10 at both ends.
      Dim bshadow As New LinearGradientBrush(box, Color.FromArgb(Clip(10.0 + (m_color.W * 30.0)), 0, 0, 0),
                                              Color.FromArgb(Clip(10.0 + (m_color.W * 10.0)), 0, 0, 0), LinearGradientMode.Horizontal)
      bshadow.WrapMode = WrapMode.TileFlipXY
      G.FillPath(bshadow, shadowPath)
      bshadow.Dispose()
      shadowPath.Dispose()
    End Sub
    Public Sub RenderSliceSilhouetteEdges(G As Graphics)
      Dim slicePen As New Pen(Color.Black)
      slicePen.LineJoin = LineJoin.Round
      G.DrawRectangle(slicePen, Me.Slice())
      slicePen.Dispose()
    End Sub

    ''' <summary>
    ''' Color0 to Color3 are the slice corner colours used by RenderSlice, each carrying the
    ''' colour's alpha.
    ''' </summary>
    Private ReadOnly Property Color0 As sd.Color
      Get
        Select Case m_space
          Case GH_ColourSpace.RGB
            Return Color.FromArgb(Clip(255.0 * m_color.W), 0, 0, Clip(255.0 * m_color.Z))

          Case GH_ColourSpace.HSV
            Return Color.FromArgb(Clip(255.0 * m_color.W), 0, 0, 0)

          Case Else
            Return Color.Black

        End Select
      End Get
    End Property
    Private ReadOnly Property Color1 As sd.Color
      Get
        Select Case m_space
          Case GH_ColourSpace.RGB
            Return Color.FromArgb(Clip(255.0 * m_color.W), 0, 255, Clip(255.0 * m_color.Z))

          Case GH_ColourSpace.HSV
            Return Color.FromArgb(Clip(255.0 * m_color.W), 0, 0, 0)

          Case Else
            Return Color.Black

        End Select
      End Get
    End Property
    Private ReadOnly Property Color2 As sd.Color
      Get
        Select Case m_space
          Case GH_ColourSpace.RGB
            Return Color.FromArgb(Clip(255.0 * m_color.W), 255, 255, Clip(255.0 * m_color.Z))

          Case GH_ColourSpace.HSV
            Return Color.FromArgb(Clip(255.0 * m_color.W), 255, 255, 255)

          Case Else
            Return Color.Black

        End Select
      End Get
    End Property
    Private ReadOnly Property Color3 As sd.Color
      Get
        Select Case m_space
          Case GH_ColourSpace.RGB
            Return Color.FromArgb(Clip(255.0 * m_color.W), 255, 0, Clip(255.0 * m_color.Z))

          Case GH_ColourSpace.HSV
            ' Full saturation at lightness 0.5 gives the pure hue for the left edge of the HSV
            ' slice.
            Dim hh As New ColorHSL(m_color.X, 1.0, 0.5)
            Return Color.FromArgb(Clip(255.0 * m_color.W), hh.ToArgbColor())

          Case Else
            Return Color.Black

        End Select
      End Get
    End Property
    ''' <summary>
    ''' Clamps to 0..255. Convert.ToByte rounds to nearest with ties to even, so 0.5 × 255 = 127.5
    ''' becomes 128.
    ''' </summary>
    Friend Shared Function Clip(val As Double) As Byte
      If (val <= 0) Then Return 0
      If (val >= 255) Then Return 255
      Return Convert.ToByte(val)
    End Function
    ''' <summary>
    ''' Takes channels in 0..1 and returns an opaque colour.
    ''' </summary>
    Friend Shared Function Clip(r As Double, g As Double, b As Double) As Color
      Return Color.FromArgb(Clip(r * 255.0), Clip(g * 255.0), Clip(b * 255.0))
    End Function

    Public Function Blend(A As sd.Color, B As sd.Color, t As Double) As sd.Color
      ' Convert.ToInt32 widens before subtracting, so a smaller B channel does not fall below zero
      ' in byte arithmetic. Example: A.R = 200, B.R = 100 and t = 0.5 give 150. The result is
      ' clipped, not t.
      Dim r As Double = A.R + (t * (Convert.ToInt32(B.R) - A.R))
      Dim g As Double = A.G + (t * (Convert.ToInt32(B.G) - A.G))
      Dim bb As Double = A.B + (t * (Convert.ToInt32(B.B) - A.B))

      Dim aa As Double = A.A + (t * (Convert.ToInt32(B.A) - A.A))
      Return sd.Color.FromArgb(Clip(aa), Clip(r), Clip(g), Clip(bb))
    End Function
    Public Function Average(A As sd.Color, B As sd.Color) As sd.Color
      Return Blend(A, B, 0.5)
    End Function
    Public Function Average(A As sd.Color, B As sd.Color, C As sd.Color, D As sd.Color) As sd.Color
      ' The first operand is widened to Integer so the sum cannot overflow a byte; four 255s sum
      ' to 1020, and a quarter of that is 255.
      Dim r As Double = 0.25 * (Convert.ToInt32(A.R) + B.R + C.R + D.R)
      Dim g As Double = 0.25 * (Convert.ToInt32(A.G) + B.G + C.G + D.G)
      Dim bb As Double = 0.25 * (Convert.ToInt32(A.B) + B.B + C.B + D.B)

      Dim aa As Double = 0.25 * (Convert.ToInt32(A.A) + B.A + C.A + D.A)
      Return sd.Color.FromArgb(Clip(aa), Clip(r), Clip(g), Clip(bb))
    End Function

  End Class
End Namespace
