' Converts between canvas units and control pixels with one translation and one uniform scale, so
' a canvas point p lands at Target + Zoom·p. Target, Zoom and Size are plain settable state.
' ComputeProjection derives the cached matrix, its inverse and the visible canvas rectangle from
' that state. It must run after any change before XFormMatrix, ApplyProjection, VisibleRegion,
' Diagonal, the MidPoint getter or IsVisible are used. The Project and Unproject methods read
' Target and Zoom directly, so they are always current.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Grasshopper.Kernel
Imports Rhino

Namespace Grasshopper.GUI.Canvas
  ''' <summary>
  ''' Represents a particular "view" on the canvas. Imagine this class to be
  ''' similar to a camera.
  ''' </summary>
  Public NotInheritable Class GH_Viewport

#Region "Enumerators"

    Public Enum GH_DisplayMatrix
      CanvasToControl = 0
      ControlToCanvas = 1
    End Enum

    ''' <summary>
    ''' Control size in pixels; every setter clamps each side to at least 5, so TargetRatio never
    ''' divides by zero.
    ''' </summary>
    Private _size As Size = New Size(500, 500)
    Public ReadOnly Property ControlMidPoint As PointF
      Get
        Return New PointF(0.5F * Width, 0.5F * Height)
      End Get
    End Property
    ''' <summary>
    ''' Taken from the cached clip, so it is in canvas units as of the last ComputeProjection.
    ''' </summary>
    Public ReadOnly Property Diagonal As Single
      Get
        Return CSng(Math.Sqrt(_clip.Width * _clip.Width + _clip.Height * _clip.Height))
      End Get
    End Property

#End Region


#Region "Constructor"
    ''' <summary>
    ''' Create a new instance of a GH_Viewport with default settings.
    ''' </summary>
    Public Sub New()
      ComputeProjection()
    End Sub
    Public Sub New(ByVal target As Point)
      _target = target
      ComputeProjection()
    End Sub
    Public Sub New(ByVal target As Point, ByVal zoom As Single)
      _target = target
      _zoom = zoom
      _zoomInverse = 1.0F / zoom

      ComputeProjection()
    End Sub
    Public Sub New(ByVal viewport As GH_Viewport)
      ' If viewport is Nothing, the defaults stay and no matrix is built, so XFormMatrix returns
      ' Nothing until ComputeProjection runs.
      [Set](viewport)
    End Sub
    Public Sub [Set](ByVal other As GH_Viewport)
      If (other IsNot Nothing) Then

        _target = other._target
        _zoom = other._zoom
        _zoomInverse = other._zoomInverse
        _size = other._size
        _clip = other._clip

        ' Cloning keeps the two viewports from sharing a mutable Matrix.
        If (other._project IsNot Nothing) Then _project = other._project.Clone()
        If (other._projectInverse IsNot Nothing) Then _projectInverse = other._projectInverse.Clone()

      End If
    End Sub
    Public Function Duplicate() As GH_Viewport
      Return New GH_Viewport(Me)
    End Function
#End Region


#Region "Projection Properties"

    ''' <summary>
    ''' Indicates the dimension of the window or control that hosts this viewport.
    ''' </summary>
    Public Property Width As Integer
      Get
        Return _size.Width
      End Get
      Set(value As Integer)
        _size.Width = Math.Max(value, 5)
      End Set
    End Property
    Public Property Height As Integer
      Get
        Return _size.Height
      End Get
      Set(value As Integer)
        _size.Height = Math.Max(value, 5)
      End Set
    End Property
    Public Property Size As Size
      Get
        Return _size
      End Get
      Set(value As Size)
        _size.Width = Math.Max(value.Width, 5)
        _size.Height = Math.Max(value.Height, 5)
      End Set
    End Property
    Public ReadOnly Property ScreenPort As Rectangle
      Get
        Return New Rectangle(0, 0, Width, Height)
      End Get
    End Property

    ''' <summary>
    ''' Only DollyZoom applies these bounds; the Zoom setters accept any value.
    ''' </summary>
    Public Const ZoomMinimum As Single = 0.05F
    Public Const ZoomMaximum As Single = 50.0F

    Public Shared ReadOnly ZoomDefault As Single = 1.0F * GH_GraphicsUtil.UiScale
    ''' <summary>
    ''' DollyZoom snaps any zoom strictly between these bounds to ZoomDefault; with a UI scale of 1,
    ''' both 0.97 and 1.05 become 1.
    ''' </summary>
    Public Shared ReadOnly ZoomDefaultLower As Single = 0.95F * ZoomDefault
    Public Shared ReadOnly ZoomDefaultUpper As Single = 1.1F * ZoomDefault

    ''' <summary>
    ''' ProjectX(0) returns Tx, so Target is where the canvas origin appears in control pixels.
    ''' </summary>
    Private _target As Point = New Point(10, 10)
    ''' <summary>
    ''' Returns the upper-left point in control window coordinates.
    ''' </summary>
    Public Property Tx As Integer
      Get
        Return _target.X
      End Get
      Set(value As Integer)
        _target.X = value
      End Set
    End Property
    Public Property Ty As Integer
      Get
        Return _target.Y
      End Get
      Set(value As Integer)
        _target.Y = value
      End Set
    End Property
    Public Property Target As Point
      Get
        Return _target
      End Get
      Set(value As Point)
        _target = value
      End Set
    End Property
    Public Property TargetRatio As SizeF
      Get
        ' Target as a fraction of the control size, so Tx 250 in a 500-wide control gives 0.5; the
        ' setter multiplies back and rounds with CInt.
        Return New SizeF(CSng(Tx / Width), CSng(Ty / Height))
      End Get
      Set(value As SizeF)
        Target = New Point(CInt(value.Width * Width), CInt(value.Height * Height))
      End Set
    End Property
    Public Property MidPoint As PointF
      Get
        ' Centre of the cached clip, so it is stale until ComputeProjection runs.
        Dim vr As RectangleF = Me.VisibleRegion
        Return New PointF(vr.X + 0.5F * vr.Width, vr.Y + 0.5F * vr.Height)
      End Get
      Set(value As PointF)
        Dim cmp As PointF = Me.ControlMidPoint
        ' Shifts Target by the gap between the control centre and where value projects now. A
        ' centre of (250,250) and a projection of (300,200) move Target by (-50,+50).
        Dim pmp As PointF = Me.ProjectPoint(value)
        _target.X += CInt(cmp.X - pmp.X)
        _target.Y += CInt(cmp.Y - pmp.Y)
      End Set
    End Property

    ''' <summary>
    ''' The general zoom factor of the projection.
    ''' </summary>
    Private _zoom As Single = 1.0F * GH_GraphicsUtil.UiScale
    Public Property Zoom As Single
      Get
        Return _zoom
      End Get
      Set(value As Single)
        ' Only Zoom and its reciprocal change; there is no range check, and a value of 0 makes
        ' ZoomInverse infinite.
        _zoom = value
        _zoomInverse = 1.0F / value
      End Set
    End Property
    Private _zoomInverse As Single = 1.0F / GH_GraphicsUtil.UiScale
    Public ReadOnly Property ZoomInverse As Single
      Get
        Return _zoomInverse
      End Get
    End Property
    Public WriteOnly Property Zoom(adjustTarget As Boolean) As Single
      Set(value As Single)
        If (Not value.Equals(Me.Zoom)) Then
          If (adjustTarget) Then
            Dim mp As PointF = Me.ControlMidPoint
            ' Scales the vector from the control centre to Target by the zoom ratio, so the canvas
            ' point under the centre stays put. With centre (250,250), Target (50,50) and zoom
            ' going from 1 to 2, Target becomes (-150,-150).
            Dim t As New Rhino.Geometry.Vector3d(Tx - mp.X, Ty - mp.Y, 0)
            t *= (value / _zoom)

            Me.Target = New Point(CInt(mp.X + t.X), CInt(mp.Y + t.Y))
          End If

          ' Must come after the Target update, because the ratio above reads the old _zoom.
          Me.Zoom = value
        End If
      End Set
    End Property

    ''' <summary>
    ''' Defines a new center point for this viewport.
    ''' </summary>
    Public Sub Focus(pt As Point)
      ' With a 500×300 control and pt (100,40), Target becomes (150,110), which centres pt when
      ' Zoom is 1.
      _target = New Point(Me.Width \ 2 - pt.X, Me.Height \ 2 - pt.Y)
    End Sub
    Public Sub Focus(pt As PointF)
      Focus(New Point(CInt(pt.X), CInt(pt.Y)))
    End Sub
    Public Sub Focus(attribute As IGH_Attributes)
      Dim x0 As Single = attribute.Bounds.Left
      Dim x1 As Single = attribute.Bounds.Right
      Dim y0 As Single = attribute.Bounds.Top
      Dim y1 As Single = attribute.Bounds.Bottom

      Focus(New PointF(0.5F * (x0 + x1), 0.5F * (y0 + y1)))
    End Sub
    Public Sub Focus(attributes As List(Of IGH_Attributes))
      ' For an empty list the extremes remain Single.MaxValue and Single.MinValue, whose sum is 0,
      ' so the origin is focused.
      Dim x0 As Single = Single.MaxValue
      Dim x1 As Single = Single.MinValue
      Dim y0 As Single = Single.MaxValue
      Dim y1 As Single = Single.MinValue

      For Each atr As IGH_Attributes In attributes
        x0 = Math.Min(x0, atr.Bounds.Left)
        x1 = Math.Max(x1, atr.Bounds.Right)
        y0 = Math.Min(y0, atr.Bounds.Top)
        y1 = Math.Max(y1, atr.Bounds.Bottom)
      Next

      Focus(New PointF(0.5F * (x0 + x1), 0.5F * (y0 + y1)))
    End Sub

#End Region

    ''' <summary>
    ''' Retrieves the transformation matrix for the given projection direction.
    ''' </summary>
    Public Function XFormMatrix(projection As GH_DisplayMatrix) As Drawing2D.Matrix
      If (projection = GH_DisplayMatrix.CanvasToControl) Then
        ' Returns the cached instance, not a copy, so a caller that alters it changes this
        ' viewport until the next ComputeProjection.
        Return _project
      Else
        Return _projectInverse
      End If
    End Function

    ''' <summary>
    ''' Applies the projection settings to a specific <paramref name="G"/> instance.
    ''' </summary>
    Public Sub ApplyProjection(G As Graphics)
      G.Transform = _project
      ' Anchors hatch and dither brush patterns at the canvas origin's control position.
      G.RenderingOrigin = New Point(Me.Target.X, Me.Target.Y)
    End Sub
    Private _project As Drawing2D.Matrix
    Private _projectInverse As Drawing2D.Matrix
    Private _clip As RectangleF
    ''' <summary>
    ''' Computes/recomputes the project matrix based on current settings.
    ''' </summary>
    Public Sub ComputeProjection()
      _project = New Drawing2D.Matrix()
      ' The default prepend order applies the scale first. Target (100,50) with Zoom 2 sends
      ' canvas (10,10) to (120,70).
      _project.Translate(_target.X, _target.Y)
      _project.Scale(_zoom, _zoom)

      'Compute Inverse
      _projectInverse = _project.Clone()
      _projectInverse.Invert()

      'Compute clip
      Dim offX As Single = (-_target.X) * Me.ZoomInverse
      Dim offY As Single = (-_target.Y) * Me.ZoomInverse
      Dim lX As Single = _size.Width * Me.ZoomInverse
      Dim lY As Single = _size.Height * Me.ZoomInverse
      ' Canvas rectangle covered by the control: Target (100,50), Zoom 2 and a 500×400 control
      ' give (-50,-25,250,200).
      _clip = New RectangleF(offX, offY, lX, lY)
    End Sub

    ''' <summary>
    ''' Gets the viewport's visible Region. Use this Region when you need to
    ''' determine whether objects (after they have been transformed) should
    ''' be drawn to the screen.
    ''' </summary>
    Public ReadOnly Property VisibleRegion As RectangleF
      Get
        Return _clip
      End Get
    End Property

#Region "Projection Methods"

    Public Function ProjectX(ByVal x As Single) As Single
      Return Tx + Zoom * x
    End Function
    Public Function ProjectY(ByVal y As Single) As Single
      Return Ty + Zoom * y
    End Function
    Public Function UnprojectX(ByVal x As Single) As Single
      Return (x - Tx) * Me.ZoomInverse
    End Function
    Public Function UnprojectY(ByVal y As Single) As Single
      Return (y - Ty) * Me.ZoomInverse
    End Function
    Public Function ProjectPoint(ByVal pt As PointF) As PointF
      Return New PointF(ProjectX(pt.X), ProjectY(pt.Y))
    End Function
    Public Function UnprojectPoint(ByVal pt As PointF) As PointF
      Return New PointF(Me.UnprojectX(pt.X), Me.UnprojectY(pt.Y))
    End Function
    Public Function ProjectRectangle(ByVal rec As RectangleF) As RectangleF
      Return New RectangleF(ProjectX(rec.X), ProjectY(rec.Y), rec.Width * Zoom, rec.Height * Zoom)
    End Function
    Public Function UnprojectRectangle(ByVal rec As RectangleF) As RectangleF
      Return New RectangleF(Me.UnprojectX(rec.X), Me.UnprojectY(rec.Y), rec.Width * Me.ZoomInverse, rec.Height * Me.ZoomInverse)
    End Function
    Public Sub Project(ByRef pt As PointF)
      pt.X = ProjectX(pt.X)
      pt.Y = ProjectY(pt.Y)
    End Sub
    Public Sub Unproject(ByRef pt As PointF)
      pt.X = Me.UnprojectX(pt.X)
      pt.Y = Me.UnprojectY(pt.Y)
    End Sub
    Public Function IsVisible(ByRef pt As PointF, Optional ByVal margin As Single = 0) As Boolean
      ' Compares against the cached clip in canvas units. The margin widens every side, and a
      ' point exactly on an edge counts as visible.
      If (pt.X - margin > _clip.Right) Then Return False
      If (pt.X + margin < _clip.Left) Then Return False
      If (pt.Y - margin > _clip.Bottom) Then Return False
      If (pt.Y + margin < _clip.Top) Then Return False
      Return True
    End Function
    Public Function IsVisible(ByRef rec As RectangleF, Optional ByVal margin As Single = 0) As Boolean
      ' True when the rectangles overlap or touch after widening by margin; containment is not
      ' required.
      If (rec.Left - margin > _clip.Right) Then Return False
      If (rec.Right + margin < _clip.Left) Then Return False
      If (rec.Top - margin > _clip.Bottom) Then Return False
      If (rec.Bottom + margin < _clip.Top) Then Return False
      Return True
    End Function

#End Region

    ''' <summary>
    ''' Dolly zooms, keeping the point under the mouse fixed.
    ''' </summary>
    Public Function DollyZoom(ByVal e As GH_CanvasMouseEvent) As Boolean

      Dim zp As Single = 0.85F
      ' One 120-unit notch gives 0.85, so a positive notch raises zoom by about 17.6% and a
      ' negative one lowers it by 15%.
      Dim zt As Single = CSng(zp ^ (e.Delta / 120.0))

      If (zt < 0.000001F) Then Return False
      ' A ZoomScale setting above 1 reverses the wheel direction.
      If (Rhino.ApplicationSettings.ViewSettings.ZoomScale > 1.0) Then zt = 1.0F / zt

      Dim z As Single = Zoom / zt
      z = Math.Max(z, ZoomMinimum)
      z = Math.Min(z, ZoomMaximum)
      ' Snaps to ZoomDefault near it or when a step would cross it. With a UI scale of 1, a -240
      ' delta from 1.176 gives 0.85, which crosses 1 and becomes 1.
      If (z > ZoomDefaultLower AndAlso z < ZoomDefaultUpper) Then z = ZoomDefault
      If (z > ZoomDefault AndAlso Zoom < ZoomDefault) Then z = ZoomDefault
      If (z < ZoomDefault AndAlso Zoom > ZoomDefault) Then z = ZoomDefault

      If (Math.Abs(z - Zoom) < 0.000001F) Then Return False

      ' Same rescaling as Zoom(adjustTarget), but about the cursor, which keeps the canvas point
      ' under the mouse fixed. The caller must still run ComputeProjection.
      Dim targ As New Rhino.Geometry.Vector3d(Tx - e.ControlX, Ty - e.ControlY, 0)
      targ *= z / Zoom

      Me.Target = New Point(CInt(e.ControlX + targ.X), CInt(e.ControlY + targ.Y))
      Me.Zoom = z

      Return True
    End Function

    ''' <summary>
    ''' Limits the guide value (in canvas units) so that its projected size stays within the given bounds. Example use: minimum font size.
    ''' </summary>
    ''' <param name="guide_value">Guide, in Canvas units.</param>
    ''' <param name="no_less_than">Minimum value to obey, in projected units.</param>
    ''' <param name="no_more_than">Maximum value to obey, in projected units.</param>
    Public Function LimitUnit(ByVal guide_value As Single, Optional ByVal no_less_than As Single = Single.MinValue, Optional ByVal no_more_than As Single = Single.MaxValue) As Single
      ' The bounds are in projected units: guide 8 at zoom 0.5 projects to 4, and with
      ' no_less_than 6 the result is 12 canvas units.
      Dim pro As Single = guide_value * _zoom
      If (pro < no_less_than) Then Return (no_less_than * _zoomInverse)
      If (pro > no_more_than) Then Return (no_more_than * _zoomInverse)
      Return guide_value
    End Function
    Public Function SolveUnit(ByVal desired As Single, ByVal no_less_than As Single, ByVal no_more_than As Single) As Single
      ' Unlike LimitUnit, the clamp is in canvas units; desired 10 at zoom 2 gives 5.
      Dim uX As Single = desired * _zoomInverse
      If (uX < no_less_than) Then Return no_less_than
      If (uX > no_more_than) Then Return no_more_than
      Return uX
    End Function
  End Class
End Namespace
