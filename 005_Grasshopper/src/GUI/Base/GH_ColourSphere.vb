' Draws and drives an interactive colour sphere: a sphere of the largest radius that fits the
' bounds minus padding, coloured from a shared bitmap by longitude and latitude. The user turns it
' by dragging its surface, or picks a colour by dragging a grip. World coordinates are control
' pixels shifted so the origin sits at the centre of Content, with Z toward the viewer;
' PointToControl drops Z, so the view looks straight down Z and the near half is Z ≥ 0. The chosen
' colour is kept as sphere parameters in m_colour, so turning the sphere moves the grip on screen
' without changing the colour. MouseDown picks the drag mode and snapshots the sphere, MouseMove
' updates m_sphere or m_colour from that snapshot, and RenderSphere paints back to front and
' leaves the grip box that the next MouseDown tests; the mesh and its painted image are caches
' cleared whenever Bounds or the sphere's orientation changes.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Rhino
Imports Rhino.Geometry
Imports Rhino.Geometry.Intersect


Namespace Grasshopper.GUI.Base

  Partial Public Class GH_ColourSphere

    ''' <summary>
    ''' Gesture of the current left-button drag: MouseDown sets it, MouseMove acts only on grip or
    ''' sphere, and MouseUp resets it to none.
    ''' </summary>
    Private Enum DragMode
      none
      sphere
      grip
      hue
      sat
      lum
    End Enum

    Public Sub New(ByVal bounds As Rectangle)
      Me.Bounds = bounds
    End Sub

    ''' <summary>
    ''' Setting the bounds centres a square content region of the largest fitting radius and
    ''' resizes the sphere, keeping its orientation.
    ''' </summary>
    Public Property Bounds() As Rectangle
      Get
        Return m_bounds
      End Get
      Set(ByVal value As Rectangle)
        m_bounds = value
        ' Radius can be zero or negative for small bounds, so r is held at least 1; e.g. bounds of
        ' 30×30 give 15 − 20 = −5, clamped to 1.
        Dim r As Integer = Math.Max(1, CInt(Radius))
        ' Content is a 2r square centred in the bounds; e.g. bounds (10, 10, 200, 150) give r =
        ' 55, centre (110, 85) and content (55, 30, 110, 110).
        m_content = New Rectangle(m_bounds.X + m_bounds.Width \ 2 - r, m_bounds.Y + m_bounds.Height \ 2 - r, 2 * r, 2 * r)
        Dim frame As Plane = Plane.WorldXY
        ' Until m_sphere holds a valid sphere the frame stays WorldXY, whose origin PointToControl
        ' maps to the centre of Content; rotations later turn the sphere about that same centre.
        If (m_sphere.IsValid) Then frame = m_sphere.EquatorialPlane
        m_sphere = New Sphere(frame, r)
        ' Mesh and image were built for the old size and are rebuilt lazily on the next render.
        ClearGeoCaches()
      End Set
    End Property

    Public ReadOnly Property Content() As Rectangle
      Get
        Return m_content
      End Get
    End Property

    Public ReadOnly Property Radius() As Single
      Get
        ' Half the smaller side minus the padding, floored; e.g. 200×150 bounds give min(100, 75)
        ' − 20 = 55.
        Return CInt(Math.Floor(Math.Min(0.5 * Me.Bounds.Width, 0.5 * Me.Bounds.Height) - padding))
      End Get
    End Property

    ''' <summary>
    ''' Colour map shared by all instances and loaded on first use by ColourAt; m_mapw and m_maph
    ''' hold its largest pixel indices.
    ''' </summary>
    Private Shared m_map As GH_MemoryBitmap
    Private Shared m_mapw As Integer
    Private Shared m_maph As Integer

    Private m_sphere As Sphere
    Private m_image As Bitmap
    Private m_mesh As Mesh

    Private m_bounds As Rectangle
    Private m_content As Rectangle
    ''' <summary>
    ''' Pixels left between the bounds and the sphere along the shorter side.
    ''' </summary>
    Private Const padding As Integer = 20
    ''' <summary>
    ''' Chosen colour as parameters on m_sphere: X is longitude and Y latitude in radians; Z is set
    ''' to 0 and not read.
    ''' </summary>
    Private m_colour As Point3d
    Private m_dragmode As DragMode
    ''' <summary>
    ''' Snapshot taken at MouseDown; each MouseMove computes the whole turn from this sphere rather
    ''' than adding to the previous move.
    ''' </summary>
    Private m_mousedown_sp As Sphere
    Private m_mousedown_pt As PointF
    ''' <summary>
    ''' Longitude and latitude of the grabbed surface point on m_mousedown_sp.
    ''' </summary>
    Private m_mousedown_uv As Point2d
    ''' <summary>
    ''' Screen box of the grip from the last RenderGrip call; MouseDown hit-tests against it, so it
    ''' stays empty until the grip has been painted once.
    ''' </summary>
    Private m_gripBox As RectangleF

    ''' <summary>
    ''' Samples the map at normalised coordinates: u wraps around like longitude and v is clamped.
    ''' E.g. u = 1.25 becomes 0.25, u = −1.25 becomes 1 − (−1 + 1.25) = 0.75, and v = 1.3 clamps to
    ''' 1.
    ''' </summary>
    Private Shared Function ColourAt(ByVal u As Double, ByVal v As Double) As Color

      If (u >= 1.0) Then
        Dim integrals As Double = Math.Floor(u)
        u = Math.Min(1.0, u - integrals)
      ElseIf (u < 0.0) Then
        Dim integrals As Double = Math.Ceiling(u)
        u = Math.Max(0.0, 1.0 - (integrals - u))
      End If

      If (v >= 1.0) Then
        v = 1.0
      ElseIf (v < 0.0) Then
        v = 0.0
      End If

      If (m_map Is Nothing) Then
        m_map = New GH_MemoryBitmap(My.Resources.Res_MaterialEditor.ConstantGrey, WrapMode.Clamp)
        m_mapw = m_map.Width - 1
        m_maph = m_map.Height - 1
      End If

      ' Scales 0..1 to the pixel range 0..width−1 and 0..height−1 and rounds, so both edges of the
      ' map are reachable.
      Return m_map.Colour(CInt(u * m_mapw), CInt(v * m_maph))

    End Function

    ''' <summary>
    ''' Built on first use after ClearGeoCaches and kept until the next clear.
    ''' </summary>
    Private ReadOnly Property Mesh() As Mesh
      Get
        If (m_mesh Is Nothing) Then
          m_mesh = CreateMesh()
        End If
        Return m_mesh
      End Get
    End Property

    Private Sub ClearGeoCaches()
      If (m_mesh IsNot Nothing) Then
        m_mesh.Dispose()
        m_mesh = Nothing
      End If
      If (m_image IsNot Nothing) Then
        m_image.Dispose()
        m_image = Nothing
      End If
    End Sub

    ''' <summary>
    ''' Vertex colours come from ColourAt at each vertex's longitude and latitude, added in vertex
    ''' order so VertexColors(i) belongs to Vertices(i).
    ''' </summary>
    Private Function CreateMesh() As Mesh
      Dim s As Sphere = Me.m_sphere
      ' s is a copy of the Sphere structure; enlarging it by 2 pixels puts the mesh just outside
      ' the sphere that the grid and grip are drawn on.
      s.Radius += 2.0
      Dim m As Mesh = Mesh.CreateFromSphere(s, 50, 20)

      Dim OverPi As Double = 0.3183098861837907
      Dim Over2Pi As Double = 0.15915494309189535
      Dim PiOver2 As Double = Math.PI / 2.0

      Dim vc As Integer = m.Vertices.Count
      For i As Integer = 0 To (vc - 1) Step 1
        Dim p As Point3d = m.Vertices(i)
        Dim u As Double
        Dim v As Double
        ' Parameters are measured on the unenlarged m_sphere, the same surface that m_colour
        ' refers to.
        m_sphere.ClosestParameter(p, u, v)

        ' Longitude 0..2π maps to u = 0..1 and latitude −π/2..π/2 to v = 0..1; e.g. a vertex on
        ' the equator at longitude π gets (0.5, 0.5).
        u *= Over2Pi
        v += PiOver2
        v *= OverPi

        m.VertexColors.Add(ColourAt(u, v))
      Next

      Return m
    End Function

    ''' <summary>
    ''' Turns a control point into sphere parameters by casting a line along Z, from 3 radii in
    ''' front of the screen plane down to the point on it, and reading the parameters of the first
    ''' intersection point returned. Returns False when the line misses the sphere, i.e. the point
    ''' lies outside its disc.
    ''' </summary>
    Private Function SphereCoordinates(pt As PointF, target As Sphere, ByRef u As Double, ByRef v As Double) As Boolean
      Dim pta As Point3d = PointToWorld(pt)
      Dim ptb As New Point3d(pta.X, pta.Y, target.Radius * 3)
      Dim ray As New Line(ptb, pta)

      Dim a As Point3d
      Dim b As Point3d
      Select Case Intersection.LineSphere(ray, target, a, b)
        Case LineSphereIntersection.None
          Return False
        Case LineSphereIntersection.Single, LineSphereIntersection.Multiple
          target.ClosestParameter(a, u, v)
          Return True
        Case Else
          Return False
      End Select
    End Function

    ''' <summary>
    ''' A press on the grip drags the chosen colour; a press elsewhere on the sphere turns it.
    ''' </summary>
    Public Function MouseDown(ByVal e As MouseEventArgs) As Boolean
      Me.m_dragmode = GH_ColourSphere.DragMode.none
      ' Any other button leaves the mode at none, ending a drag begun earlier.
      If (e.Button <> MouseButtons.Left) Then Return False
      Dim u As Double
      Dim v As Double
      ' The grip is tested first, so a press where the grip overlaps the sphere drags the colour
      ' rather than turning the sphere.
      If (m_gripBox.Contains(e.Location)) Then
        Me.m_dragmode = GH_ColourSphere.DragMode.grip
      ElseIf (SphereCoordinates(e.Location, m_sphere, u, v)) Then
        Me.m_dragmode = GH_ColourSphere.DragMode.sphere
        m_mousedown_uv = New Point2d(u, v)
      Else
        Return False
      End If
      ' Both modes keep the sphere and the press point as they were at this moment.
      m_mousedown_sp = m_sphere
      m_mousedown_pt = e.Location
      Return True
    End Function

    Public Function MouseMove(ByVal e As MouseEventArgs) As Boolean
      Dim u As Double
      Dim v As Double
      Select Case m_dragmode
        Case GH_ColourSphere.DragMode.grip
          If (Not SphereCoordinates(e.Location, m_sphere, u, v)) Then Return False
          ' The colour follows the surface point under the cursor; the caches stay, as the sphere
          ' itself is unchanged.
          m_colour = New Point3d(u, v, 0.0)
          Return True
        Case GH_ColourSphere.DragMode.sphere
          ' The point grabbed at mouse down follows the mouse across the sphere.
          Dim p0 As Point3d = m_mousedown_sp.PointAt(m_mousedown_uv.X, m_mousedown_uv.Y)
          Dim p1 As Point3d = PointToWorld(e.Location)
          ' Lifts the cursor onto the near half of the snapshot sphere, centred on the world
          ' origin: z = √(R² − x² − y²). E.g. R = 100 with the cursor at (60, 0) gives h = 6400
          ' and z = 80; a cursor outside the disc gives h < 0 and the move is ignored.
          Dim h As Double = m_mousedown_sp.Radius ^ 2 - (p1.X ^ 2 + p1.Y ^ 2)
          If (h < 0.0) Then Return False
          p1.Z = Math.Sqrt(h)
          Dim s As Sphere = m_mousedown_sp
          ' Rotates about the centre by the turn that takes the grabbed point's direction to the
          ' lifted cursor's direction, so the grabbed point ends up under the cursor.
          s.Transform(Transform.Rotation(p0 - s.Center, p1 - s.Center, s.Center))
          m_sphere = s
          ' Mesh colours and the painted image depend on orientation, so both are rebuilt.
          ClearGeoCaches()
          Return True
      End Select
      Return False
    End Function

    Public Function MouseUp(ByVal e As MouseEventArgs) As Boolean
      Me.m_dragmode = GH_ColourSphere.DragMode.none
      ' Always reports the event as handled, even when no drag was in progress.
      Return True
    End Function

    ''' <summary>
    ''' Paint order sets the overlap: the far grip first so the sphere covers it, then shaded faces,
    ''' grid, iso curves and outline, and the near grip with its dashed area last, on top.
    ''' </summary>
    Public Sub RenderSphere(ByVal G As Graphics)
      RenderGripBack(G)
      RenderFCMesh(G)
      RenderSphereGrid(G)
      RenderIsoCurves(G)
      RenderSphereOutline(G)
      RenderGripFront(G)
    End Sub

    ''' <summary>
    ''' The grip while the chosen point lies on the far half of the sphere (Z &lt; 0): drawn faint, under
    ''' the sphere, so only what sticks out past the outline shows.
    ''' </summary>
    Private Sub RenderGripBack(ByVal G As Graphics)
      Dim p As Point3d = m_sphere.PointAt(m_colour.X, m_colour.Y)
      If (p.Z >= 0.0) Then Return
      RenderGrip(G, p, 100)
    End Sub

    ''' <summary>
    ''' The grip while the chosen point lies on the near half (Z ≥ 0), drawn over everything with the
    ''' dashed grip region around it.
    ''' </summary>
    Private Sub RenderGripFront(ByVal G As Graphics)
      Dim p As Point3d = m_sphere.PointAt(m_colour.X, m_colour.Y)
      If (p.Z < 0.0) Then Return
      RenderGripArea(G)
      RenderGrip(G, p, 255)
    End Sub

    ''' <summary>
    ''' Fills the grip shape at the point with the colour under it and remembers its box for hit
    ''' testing. The grip radius is a tenth of the sphere radius.
    ''' </summary>
    Private Sub RenderGrip(ByVal G As Graphics, ByVal p As Point3d, ByVal alpha As Integer)
      Dim pt As PointF = PointToControl(p)
      Dim gripRadius As Single = CSng(0.1 * m_sphere.Radius)
      ' MouseDown tests this box, so hit testing follows where the grip was last drawn.
      m_gripBox = New RectangleF(pt.X - gripRadius, pt.Y - gripRadius, 2 * gripRadius, 2 * gripRadius)

      ' The same mapping as CreateMesh: longitude 0..2π and latitude −π/2..π/2 to 0..1.
      Dim fill As Color = ColourAt(m_colour.X / (2.0 * Math.PI), (m_colour.Y + Math.PI / 2.0) / Math.PI)
      Dim path As GraphicsPath = GripShape(pt, gripRadius)
      Dim brush As New SolidBrush(Color.FromArgb(alpha, fill))
      Dim edge As New Pen(Color.FromArgb(alpha, Color.Black), 1)
      G.SmoothingMode = SmoothingMode.AntiAlias
      G.FillPath(brush, path)
      G.DrawPath(edge, path)
      brush.Dispose()
      edge.Dispose()
      path.Dispose()
    End Sub

    ''' <summary>
    ''' Cuts the circle where it crosses the world XY plane. over gets the half below the plane
    ''' (midpoint Z &lt; 0) and under the half on or above it, as RenderArc sorts its pieces. A circle
    ''' that does not cross the plane goes whole to its side and leaves the other arc invalid.
    ''' </summary>
    Private Sub SplitCircle(ByVal c As Circle, ByRef over As Arc, ByRef under As Arc)
      over = New Arc()
      under = New Arc()

      Dim t0 As Double
      Dim t1 As Double
      Dim pieces As New List(Of Arc)
      If (Intersection.PlaneCircle(Plane.WorldXY, c, t0, t1) = PlaneCircleIntersection.Secant) Then
        Dim a0 As Double = Math.Min(t0, t1)
        Dim a1 As Double = Math.Max(t0, t1)
        pieces.Add(New Arc(c, New Interval(a0, a1)))
        ' The second piece runs from a1 round past 2π to a0, so the two pieces cover the circle
        ' once; e.g. t0 = 1 and t1 = 4 give [1, 4] and [4, 1 + 2π].
        pieces.Add(New Arc(c, New Interval(a1, a0 + 2.0 * Math.PI)))
      Else
        pieces.Add(New Arc(c, 2.0 * Math.PI))
      End If

      For Each piece As Arc In pieces
        If (piece.MidPoint.Z < 0.0) Then
          over = piece
        Else
          under = piece
        End If
      Next
    End Sub

    Private Sub RenderFCMesh(ByVal G As Graphics)
      If (m_image Is Nothing) Then
        Dim tmp As Mesh = Me.Mesh
        ' The faces of the near half are painted once, in control coordinates, in the mean
        ' colour of their vertices; the brush below takes the content part of the image.
        Dim area As Rectangle = Me.Content
        If (tmp IsNot Nothing AndAlso area.Width > 0 AndAlso area.Height > 0) Then
          ' Sized to Right and Bottom so faces can be drawn directly in control coordinates; only
          ' the part inside Content is used.
          m_image = New Bitmap(area.Right, area.Bottom)
          Using ig As Graphics = Graphics.FromImage(m_image)
            For f As Integer = 0 To tmp.Faces.Count - 1
              Dim face As MeshFace = tmp.Faces(f)
              Dim ids As Integer() = If(face.IsTriangle, New Integer() {face.A, face.B, face.C}, New Integer() {face.A, face.B, face.C, face.D})
              Dim pts As New List(Of PointF)
              Dim z As Double = 0.0, r As Double = 0.0, gr As Double = 0.0, bl As Double = 0.0
              For Each id As Integer In ids
                pts.Add(PointToControl(tmp.Vertices(id)))
                z += tmp.Vertices(id).Z
                Dim vc As Color = tmp.VertexColors(id)
                r += vc.R : gr += vc.G : bl += vc.B
              Next
              ' The sum of the vertex Z values has the same sign as their mean, so a face whose
              ' centre lies behind the screen plane is skipped.
              If (z < 0.0) Then Continue For
              ' Flat colour per face: the average of its vertices' R, G and B.
              Using fb As New SolidBrush(Color.FromArgb(CInt(r / ids.Length), CInt(gr / ids.Length), CInt(bl / ids.Length)))
                ig.FillPolygon(fb, pts.ToArray())
              End Using
            Next
          End Using
        End If
      End If

      If (m_image IsNot Nothing) Then
        Dim c As Rectangle = Me.Content
        ' The brush takes the Content part of the cached image as its tile, and the translation
        ' lines that tile up with Content so each pixel lands where it was painted.
        Dim b As New TextureBrush(m_image, WrapMode.Tile, c)
        ' Elements(0) is the horizontal scale of the graphics transform when it has no rotation;
        ' at exactly 1 nearest-neighbour keeps the cached pixels sharp, and at any other scale
        ' bicubic smooths the resampling.
        If (G.Transform.Elements(0) = 1.0F) Then
          G.InterpolationMode = InterpolationMode.NearestNeighbor
        Else
          G.InterpolationMode = InterpolationMode.HighQualityBicubic
        End If
        b.TranslateTransform(CSng(c.X), CSng(c.Y))
        G.SmoothingMode = SmoothingMode.AntiAlias
        G.FillEllipse(b, c)
        b.Dispose()
      End If
    End Sub

    Private Sub RenderSphereContent(ByVal G As Graphics)
      G.SmoothingMode = SmoothingMode.AntiAlias
      G.FillEllipse(Brushes.LightGray, Me.Content)
    End Sub
    Private Sub RenderSphereOutline(ByVal G As Graphics)
      G.SmoothingMode = SmoothingMode.AntiAlias
      ' A faint 3-pixel stroke under a 1-pixel black one gives the outline a soft edge.
      Dim p0 As New Pen(Color.FromArgb(30, Color.Black), 3)
      Dim p1 As New Pen(Color.Black, 1)
      Dim r As Rectangle = Content
      G.DrawEllipse(p0, r)
      G.DrawEllipse(p1, r)
      p0.Dispose()
      p1.Dispose()
    End Sub
    ''' <summary>
    ''' Outlines the region around the chosen point: the circle where a sphere of 0.35 times the
    ''' radius, centred on that point, cuts the main sphere. RenderCircle draws its far part faint
    ''' and its near part dark, both dashed; nothing is drawn unless the spheres meet in a circle.
    ''' </summary>
    Private Sub RenderGripArea(ByVal G As Graphics)
      Dim p As Point3d = Me.m_sphere.PointAt(m_colour.X, m_colour.Y)
      Dim s As New Sphere(p, Me.m_sphere.Radius * 0.35)
      Dim c As Circle

      Dim t As SphereSphereIntersection = Intersection.SphereSphere(Me.m_sphere, s, c)
      If (t = SphereSphereIntersection.Circle) Then
        Dim pen1 As New Pen(Color.FromArgb(50, Color.Black), 1)
        Dim pen2 As New Pen(Color.FromArgb(200, Color.Black), 1)
        pen1.DashPattern = New Single() {2, 2}
        pen2.DashPattern = pen1.DashPattern
        RenderCircle(G, c, pen1, pen2)
        pen1.Dispose()
        pen2.Dispose()
      End If
    End Sub

    ''' <summary>
    ''' Draws the meridian and the parallel through the chosen colour; far parts are thin dashed
    ''' lines, near parts 2-pixel solid ones.
    ''' </summary>
    Private Sub RenderIsoCurves(ByVal G As Graphics)
      Dim penA As New Pen(Color.FromArgb(100, Color.Black), 1)
      Dim penB As New Pen(Color.FromArgb(100, Color.Black), 2)

      penA.DashPattern = New Single() {2, 2}

      'Render parametric curves
      Dim u As Circle = Me.m_sphere.LongitudeRadians(Me.m_colour.X)
      Dim v As Circle = Me.m_sphere.LatitudeRadians(Me.m_colour.Y)

      G.SmoothingMode = SmoothingMode.AntiAlias
      RenderCircle(G, u, penA, penB)
      RenderCircle(G, v, penA, penB)

      penA.Dispose()
      penB.Dispose()
    End Sub

    Private Sub RenderSphereGrid(ByVal G As Graphics)
      Dim gridPen As New Pen(Color.FromArgb(30, Color.Black), 1)
      Dim ugrid As New Interval(0, Math.PI * 2)
      Dim vgrid As New Interval(-Math.PI / 2, Math.PI / 2)

      G.SmoothingMode = SmoothingMode.AntiAlias

      ' Seven parallels at eighths of the latitude range, skipping the poles; e.g. i = 1 gives
      ' −π/2 + π/8, which is −67.5°.
      For i As Integer = 1 To 7
        Dim c As Circle = Me.m_sphere.LatitudeRadians(vgrid.ParameterAt(i / 8.0))
        ' With Nothing as the first pen the far half is left undrawn, so the grid shows on the
        ' near half only.
        RenderCircle(G, c, Nothing, gridPen)
      Next
      ' Sixteen meridians 22.5° apart, each a three-point arc from −67.5° through the equator to
      ' +67.5°, so they end on the outermost parallels rather than meeting at the poles.
      For i As Integer = 0 To 15
        Dim t As Double = ugrid.ParameterAt(i / 16.0)
        Dim x As Double = vgrid.ParameterAt(0.125)
        Dim y As Double = vgrid.ParameterAt(0.5)
        Dim z As Double = vgrid.ParameterAt(1.0 - 0.125)
        Dim meridian As New Arc(Me.m_sphere.PointAt(t, x), Me.m_sphere.PointAt(t, y), Me.m_sphere.PointAt(t, z))

        RenderArc(G, meridian, Nothing, gridPen)
      Next

      gridPen.Dispose()
    End Sub

    ''' <summary>
    ''' Splits the circle at the screen plane and strokes the far arc with p0 and the near arc with
    ''' p1; a Nothing pen skips that side.
    ''' </summary>
    Private Sub RenderCircle(ByVal G As Graphics, ByVal c As Circle, ByVal p0 As Pen, ByVal p1 As Pen)
      Dim over As Arc
      Dim under As Arc
      SplitCircle(c, over, under)

      If (p0 IsNot Nothing AndAlso over.IsValid) Then
        Dim points As List(Of PointF) = RhinoCurveToGDICurve(over)
        If (points IsNot Nothing AndAlso points.Count > 1) Then
          G.DrawLines(p0, points.ToArray)
        End If
      End If

      If (p1 IsNot Nothing AndAlso under.IsValid) Then
        Dim points As List(Of PointF) = RhinoCurveToGDICurve(under)
        If (points IsNot Nothing AndAlso points.Count > 1) Then
          G.DrawLines(p1, points.ToArray)
        End If
      End If
    End Sub

    ''' <summary>
    ''' Same as RenderCircle but for an arc, which may cross the plane once, twice or not at all, so
    ''' each side can have several pieces.
    ''' </summary>
    Private Sub RenderArc(ByVal G As Graphics, ByVal a As Arc, ByVal p0 As Pen, ByVal p1 As Pen)
      If (p0 IsNot Nothing) Then
        For Each segment As Arc In SplitArc(a, True)
          Dim points As List(Of PointF) = RhinoCurveToGDICurve(segment)
          If (points IsNot Nothing AndAlso points.Count > 1) Then
            G.DrawLines(p0, points.ToArray)
          End If
        Next
      End If

      If (p1 IsNot Nothing) Then
        For Each segment As Arc In SplitArc(a, False)
          Dim points As List(Of PointF) = RhinoCurveToGDICurve(segment)
          If (points IsNot Nothing AndAlso points.Count > 1) Then
            G.DrawLines(p1, points.ToArray)
          End If
        Next
      End If
    End Sub

    Private Function RhinoCurveToGDICurve(ByVal c As Arc) As List(Of PointF)
      Return RhinoCurveToGDICurve(c.ToNurbsCurve)
    End Function

    ''' <summary>
    ''' Samples about one point per 3 units of curve length, both ends included; e.g. a length of
    ''' 150 gives svals = 50 and 51 points. PointToControl drops Z, so this is the flat projection
    ''' onto the control.
    ''' </summary>
    Private Function RhinoCurveToGDICurve(ByVal c As Curve) As List(Of PointF)
      Dim domain As Interval = c.Domain
      Dim lin As List(Of PointF) = New List(Of PointF)

      Dim length As Double = c.GetLength
      Dim svals As Integer = CInt(length / 3.0)
      For i As Integer = 0 To svals
        Dim t As Double = domain.ParameterAt(i / svals)
        Dim pt As Point3d = c.PointAt(t)
        Dim pf As PointF = PointToControl(pt)

        lin.Add(pf)
      Next

      Return lin
    End Function

    ''' <summary>
    ''' Splits an arc where its full circle crosses the world XY plane and keeps only the pieces on
    ''' the wanted side: below = True keeps pieces whose midpoint has Z &lt; 0, False those with Z ≥
    ''' 0.
    ''' </summary>
    Private Function SplitArc(ByVal a As Arc, ByVal below As Boolean) As IEnumerable(Of Arc)
      Dim result As List(Of Arc) = New List(Of Arc)

      Dim c As New Circle(a.Plane, a.Radius)

      Dim t0 As Double
      Dim t1 As Double
      Select Case Intersection.PlaneCircle(Plane.WorldXY, c, t0, t1)
        Case PlaneCircleIntersection.None, PlaneCircleIntersection.Tangent, PlaneCircleIntersection.Parallel, PlaneCircleIntersection.Coincident
          result.Add(a)
        Case PlaneCircleIntersection.Secant
          Dim p0 As Point3d = c.PointAt(t0)
          Dim p1 As Point3d = c.PointAt(t1)
          ' The crossings belong to the full circle; ClosestParameter maps them onto the arc, and
          ' the distance test below tells which crossings actually lie on the arc rather than
          ' beyond its ends.
          t0 = a.ClosestParameter(p0)
          t1 = a.ClosestParameter(p1)

          Dim t0_match As Boolean = p0.DistanceTo(a.PointAt(t0)) < 0.00000001
          Dim t1_match As Boolean = p1.DistanceTo(a.PointAt(t1)) < 0.00000001

          ' One crossing on the arc gives two pieces and both give three, cut in increasing order;
          ' with neither, the arc stays whole.
          If (t0_match And Not t1_match) Then
            Dim b As Arc = a
            b.Trim(New Interval(b.AngleDomain.Min, t0))
            result.Add(b)

            b = a
            b.Trim(New Interval(t0, b.AngleDomain.Max))
            result.Add(b)
          ElseIf (Not t0_match And t1_match) Then
            Dim b As Arc = a
            b.Trim(New Interval(b.AngleDomain.Min, t1))
            result.Add(b)

            b = a
            b.Trim(New Interval(t1, b.AngleDomain.Max))
            result.Add(b)
          ElseIf (t0_match And t1_match) Then
            Dim b As Arc = a
            b.Trim(New Interval(b.AngleDomain.Min, Math.Min(t0, t1)))
            result.Add(b)

            b = a
            b.Trim(New Interval(Math.Min(t0, t1), Math.Max(t0, t1)))
            result.Add(b)

            b = a
            b.Trim(New Interval(Math.Max(t0, t1), b.AngleDomain.Max))
            result.Add(b)
          Else
            result.Add(a)
          End If
      End Select

      If (below) Then
        ' Walking backwards lets RemoveAt drop items without skipping the next one; invalid pieces
        ' are dropped along with those on the unwanted side.
        For i As Integer = result.Count - 1 To 0 Step -1
          If (Not result(i).IsValid) Then
            result.RemoveAt(i)
            Continue For
          End If
          If (result(i).MidPoint.Z >= 0.0) Then
            result.RemoveAt(i)
            Continue For
          End If
        Next
      Else
        For i As Integer = result.Count - 1 To 0 Step -1
          If (Not result(i).IsValid) Then
            result.RemoveAt(i)
            Continue For
          End If
          If (result(i).MidPoint.Z < 0.0) Then
            result.RemoveAt(i)
            Continue For
          End If
        Next
      End If

      Return result
    End Function

    ''' <summary>
    ''' World to control: adds the world X and Y to the centre of Content and ignores Z; e.g. with
    ''' content (55, 30, 110, 110) the world point (10, −20, 40) lands at (120, 65).
    ''' </summary>
    Private Function PointToControl(ByVal pt As Point3d) As PointF
      Dim area As Rectangle = Me.Content
      Dim cx As Double = area.X + 0.5 * area.Width
      Dim cy As Double = area.Y + 0.5 * area.Height

      Return New PointF(CSng(cx + pt.X), CSng(cy + pt.Y))
    End Function

    ''' <summary>
    ''' Inverse of PointToControl, placing the result on the screen plane Z = 0.
    ''' </summary>
    Private Function PointToWorld(ByVal pt As PointF) As Point3d
      Dim area As Rectangle = Me.Content
      Dim cx As Double = area.X + 0.5 * area.Width
      Dim cy As Double = area.Y + 0.5 * area.Height

      Return New Point3d(pt.X - cx, pt.Y - cy, 0.0)
    End Function

    ''' <summary>
    ''' Builds the grip outline, foreshortened toward the sphere's rim. Within half the sphere's
    ''' screen radius it is a full circle; further out the outward half stays a half circle and the
    ''' inward half is flattened.
    ''' </summary>
    Private Function GripShape(ByVal pt As PointF, ByVal gripRadius As Single) As GraphicsPath
      Dim area As RectangleF = CType(Me.Content, RectangleF)
      Dim center As New PointF(area.X + 0.5F * area.Width, area.Y + 0.5F * area.Height)
      Dim gripbox As New RectangleF(pt.X - gripRadius, pt.Y - gripRadius, gripRadius * 2, gripRadius * 2)
      Dim distance As Double = Math.Sqrt((pt.X - center.X) ^ 2 + (pt.Y - center.Y) ^ 2)
      Dim fraction As Double = distance / (0.5F * area.Width)
      Dim path As New GraphicsPath

      If (fraction <= 0.5) Then
        path.AddEllipse(gripbox)
        Return path
      End If

      path.AddArc(gripbox, 270, 180)
      ' Flattening grows with the square of how far past the halfway mark the grip sits; e.g.
      ' fraction 0.75 gives w = 0.25, so the inner half-ellipse narrows by a quarter of the grip
      ' radius.
      Dim w As Double = (2 * (fraction - 0.5)) ^ 2
      ' Close to the rim (w ≥ 0.95) the inner half is cut straight across.
      If (w >= 0.95) Then
        path.CloseFigure()
      Else
        w *= 0.5F * gripbox.Width
        gripbox.Inflate(-CSng(w), 0.0F)
        path.AddArc(gripbox, 90, 180)
      End If

      ' Turns the shape about the grip point by its screen angle from the centre, so the full
      ' right half faces away from the centre.
      Dim angle As Double = Math.Atan2(CDbl(pt.Y - center.Y), CDbl(pt.X - center.X))
      angle = RhinoMath.ToDegrees(angle)
      Dim rout As New Drawing2D.Matrix
      rout.RotateAt(CSng(angle), pt)
      path.Transform(rout)
      Return path
    End Function

  End Class

End Namespace
