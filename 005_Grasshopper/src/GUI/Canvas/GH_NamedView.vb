' GH_NamedView stores a canvas camera as a zoom factor plus an anchor point, which is read either
' as the viewport's Tx/Ty translation (target) or as its midpoint (center). The constructors
' derive that state in three ways: by fitting a rectangle into a view box, by shifting a viewport
' just enough to bring a projected point into a region, or by shifting it so a point lands on a
' given pixel. SetToViewport applies the state either at once or as a blocking animation that
' redraws on every frame and raises SmoothFrame. Write and Read persist all four values through
' GH_IO, storing the type as a boolean.
Imports Grasshopper.Kernel
Imports GH_IO
Imports GH_IO.Serialization
Imports System.Drawing

Namespace Grasshopper.GUI.Canvas
  Public Class GH_NamedView
    Implements GH_ISerializable


#Region " Members "

    ''' <summary>
    ''' These defaults give a target-anchored view at unit zoom, translated by 20 pixels on each
    ''' axis; the parameterless constructor keeps them.
    ''' </summary>
    Private m_type As GH_NamedViewType = GH_NamedViewType.target
    Private m_point As New PointF(20, 20)
    Private m_zoom As Single = 1.0F
    Private m_name As String = "unnamed"

#End Region

#Region " Constructors "
    Public Sub New()
      m_type = GH_NamedViewType.target
    End Sub
    Public Sub New(ByVal view_name As String, ByVal view_point As PointF, Optional view_zoom As Single = 1.0F, Optional view_type As GH_NamedViewType = GH_NamedViewType.target)
      m_name = view_name
      m_point = view_point
      m_zoom = view_zoom
      m_type = view_type
    End Sub
    ''' <summary>
    ''' Fits target_box inside view_box and centres it. For example, with view 800x600 at 0,0 and
    ''' target 1600x600 at 100,0: scale is min(0.5, 1, 1) = 0.5, off_x is 0, off_y is 150, and the
    ''' point becomes (-50, 150).
    ''' </summary>
    Public Sub New(ByVal view_box As Rectangle, ByVal target_box As RectangleF)
      Dim scale_x As Single = view_box.Width / target_box.Width
      Dim scale_y As Single = view_box.Height / target_box.Height

      ' Capping the scale at 1 means a small target is centred at 100% zoom instead of being
      ' enlarged.
      Dim scale As Single = Math.Min(Math.Min(scale_x, scale_y), 1.0F)
      Dim off_x As Single = 0.5F * (view_box.Width - scale * target_box.Width)
      Dim off_y As Single = 0.5F * (view_box.Height - scale * target_box.Height)

      ' The anchor is a translation, so content point target_box.X maps to view_box.X + off_x at
      ' the chosen scale.
      m_point.X = view_box.X - scale * target_box.X + off_x
      m_point.Y = view_box.Y - scale * target_box.Y + off_y
      m_zoom = scale
      m_name = String.Empty
      m_type = GH_NamedViewType.target
    End Sub

    ''' <summary>
    ''' If the projected target already lies inside region, both offsets stay zero and the current
    ''' translation and zoom are copied unchanged.
    ''' </summary>
    Public Sub New(ByVal view As GH_Viewport, ByVal region As Rectangle, ByVal target As PointF)

      Dim offX As Single = 0.0F
      Dim offY As Single = 0.0F
      target = view.ProjectPoint(target)

      ' Each axis moves just far enough to bring the point to the nearest edge. For example, with
      ' region X from 0 to 100 and projected X of 130, offX is -30.
      If (target.X < region.X) Then
        offX = region.X - target.X
      ElseIf (target.X > region.Right) Then
        offX = region.Right - target.X
      End If

      If (target.Y < region.Y) Then
        offY = region.Y - target.Y
      ElseIf (target.Y > region.Bottom) Then
        offY = region.Bottom - target.Y
      End If

      m_point.X = view.Tx + offX
      m_point.Y = view.Ty + offY
      m_zoom = view.Zoom
      m_name = String.Empty
      m_type = GH_NamedViewType.target
    End Sub
    ''' <summary>
    ''' Shifts the translation so that the projected target lands exactly on the screen pixel point,
    ''' keeping the current zoom.
    ''' </summary>
    Public Sub New(ByVal view As GH_Viewport, ByVal point As Point, ByVal target As PointF)
      target = view.ProjectPoint(target)
      Dim offX As Single = point.X - target.X
      Dim offY As Single = point.Y - target.Y
      m_point.X = view.Tx + offX
      m_point.Y = view.Ty + offY
      m_zoom = view.Zoom
      m_name = String.Empty
      m_type = GH_NamedViewType.target
    End Sub

#End Region

#Region " Properties "

    Public Property Name As String
      Get
        Return m_name
      End Get
      Set(value As String)
        m_name = value
      End Set
    End Property
    Public Property Zoom As Single
      Get
        Return m_zoom
      End Get
      Set(value As Single)
        m_zoom = value
      End Set
    End Property
    Property Point As PointF
      Get
        Return m_point
      End Get
      Set(value As PointF)
        m_point = value
      End Set
    End Property
    Property Type As GH_NamedViewType
      Get
        Return m_type
      End Get
      Set(value As GH_NamedViewType)
        m_type = value
      End Set
    End Property

    ''' <summary>
    ''' Target views capture the viewport's integer Target as a PointF. Center views capture
    ''' MidPoint instead, so Point means a different thing depending on the type.
    ''' </summary>
    Public Sub LoadFromViewport(vp As GH_Viewport, view_type As GH_NamedViewType)

      Zoom = vp.Zoom
      Type = view_type

      If view_type = GH_NamedViewType.target Then
        Point = CType(vp.Target, PointF)
      Else
        Point = vp.MidPoint
      End If

    End Sub
    Public Sub SetToViewport(cv As GH_Canvas)
      SetToViewport(cv.Viewport)
      cv.Refresh()
    End Sub
    ''' <summary>
    ''' ComputeProjection runs last so the projection reflects both the new zoom and the new anchor.
    ''' A Type that matches neither case changes only the zoom.
    ''' </summary>
    Public Sub SetToViewport(vp As GH_Viewport)
      vp.Zoom = Zoom
      Select Case Type
        Case GH_NamedViewType.target
          vp.Target = GH_Convert.ToPoint(Point)
        Case GH_NamedViewType.center
          vp.MidPoint = Point
      End Select
      vp.ComputeProjection()
    End Sub
    ''' <summary>
    ''' length is in milliseconds. A Type matching neither case leaves the viewport untouched.
    ''' </summary>
    Public Sub SetToViewport(cv As GH_Canvas, length As Integer)
      Select Case Type
        Case GH_NamedViewType.target : SetSmoothTarget(cv, length)
        Case GH_NamedViewType.center : SetSmoothCenter(cv, length)
      End Select
    End Sub

#End Region

#Region " Smooth Animator "

    ''' <summary>
    ''' Runs a busy loop on the calling thread until length milliseconds have passed, recomputing t
    ''' from the clock on each pass. No input is handled until it ends.
    ''' </summary>
    Private Sub SetSmoothCenter(cv As GH_Canvas, length As Integer)
      Dim now As DateTime = DateTime.Now

      Dim x0, y0, s0 As Single
      Dim x1, y1, s1 As Single

      x0 = cv.Viewport.MidPoint.X
      y0 = cv.Viewport.MidPoint.Y
      s0 = cv.Viewport.Zoom

      x1 = Point.X
      y1 = Point.Y
      s1 = Zoom

      While True

        Dim dt As Double = (DateTime.Now - now).TotalMilliseconds
        If (dt >= length) Then Exit While

        Dim t As Single
        t = Convert.ToSingle(dt / length)
        ' This is smoothstep, 3t²-2t³, which eases in and out. For example, t = 0.25 becomes
        ' 0.15625.
        t = t * t * (3 - (2 * t))

        Dim x, y, s As Single

        x = Blend(x0, x1, t)
        y = Blend(y0, y1, t)
        ' Zoom is interpolated in reciprocal space so the apparent scale changes evenly.
        s = BlendExponential(s0, s1, t)

        cv.Viewport.Zoom = s
        cv.Viewport.MidPoint = New PointF(x, y)
        cv.Viewport.ComputeProjection()
        cv.Refresh()
        RaiseEvent SmoothFrame(Me, cv)
      End While

      ' The loop exits before t reaches 1, so the exact end state is set here. If length is zero
      ' or negative, the view jumps straight to it.
      cv.Viewport.Zoom = Zoom
      cv.Viewport.MidPoint = Point
      cv.Viewport.ComputeProjection()
      cv.Refresh()
    End Sub
    ''' <summary>
    ''' Same timing as SetSmoothCenter, but the zoom is blended linearly and the translation is
    ''' rounded to whole pixels on each frame.
    ''' </summary>
    Private Sub SetSmoothTarget(cv As GH_Canvas, length As Integer)

      Dim now As DateTime = DateTime.Now

      Dim x0, y0, s0 As Single
      Dim x1, y1, s1 As Single

      x0 = cv.Viewport.Tx
      y0 = cv.Viewport.Ty
      s0 = cv.Viewport.Zoom

      x1 = Point.X
      y1 = Point.Y
      s1 = Zoom

      While True

        Dim dt As Double = (DateTime.Now - now).TotalMilliseconds
        If (dt >= length) Then Exit While

        Dim t As Single
        t = Convert.ToSingle(dt / length)
        t = t * t * (3 - (2 * t))

        Dim x, y, s As Single

        x = Blend(x0, x1, t)
        y = Blend(y0, y1, t)
        s = Blend(s0, s1, t)

        cv.Viewport.Target = New Point(Convert.ToInt32(x), Convert.ToInt32(y))
        cv.Viewport.Zoom = s
        cv.Viewport.ComputeProjection()
        cv.Refresh()
        RaiseEvent SmoothFrame(Me, cv)
      End While

      cv.Viewport.Zoom = Zoom
      cv.Viewport.Target = GH_Convert.ToPoint(Point)
      cv.Viewport.ComputeProjection()
      cv.Refresh()
    End Sub

    ''' <summary>
    ''' Raised after each intermediate frame has been refreshed, but not after the final snap.
    ''' </summary>
    Public Event SmoothFrame(sender As GH_NamedView, canvas As GH_Canvas)

    Private Function Blend(ByVal A As Single, ByVal B As Single, ByVal t As Single) As Single
      Return A + t * (B - A)
    End Function
    ''' <summary>
    ''' Harmonic blend. For example, with A=1, B=4 and t=0.5: k = 0.5·1 + 0.5·0.25 = 0.625, giving
    ''' 1.6 rather than the linear 2.5.
    ''' </summary>
    Private Function BlendExponential(ByVal A As Single, ByVal B As Single, ByVal t As Single) As Single
      Dim i As Single = 1.0F / A
      Dim j As Single = 1.0F / B
      Dim k As Single = ((1 - t) * i) + (t * j)
      Return 1.0F / k
    End Function

#End Region

#Region " IO "

    Public Function Write(ByVal writer As GH_IWriter) As Boolean Implements GH_ISerializable.Write
      writer.SetString("Name", Name)
      writer.SetSingle("Zoom", Zoom)
      writer.SetDrawingPointF("Anchor", Point)
      ' The type is stored as a boolean, so only target versus not-target survives a round trip.
      writer.SetBoolean("AnchorIsTarget", Type = GH_NamedViewType.target)
      Return True
    End Function

    Public Function Read(ByVal reader As GH_IReader) As Boolean Implements GH_ISerializable.Read
      Name = reader.GetString("Name")
      Zoom = reader.GetSingle("Zoom")
      Point = reader.GetDrawingPointF("Anchor")

      ' Any stored false comes back as center.
      If reader.GetBoolean("AnchorIsTarget") Then
        Type = GH_NamedViewType.target
      Else
        Type = GH_NamedViewType.center
      End If
      Return True
    End Function

#End Region

  End Class
End Namespace
