' Draws a jump object as a circle with an arrowhead aimed at the next jump (or a plain circle with
' an X when there is none). It hit-tests clicks and selection boxes against that shape, and a left
' double-click animates the canvas view to the next or previous jump. Render on the Objects
' channel caches m_shapeBounds from the arrow path, and every pick and hover test first checks
' that cached box, so hit testing relies on an earlier render. Mouse moves toggle a hover flag
' that asks for a repaint, and the Overlay channel fades a dashed line to the next jump in and out
' while the cursor is near the centre.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports System.Drawing.Drawing2D
Imports System.Drawing

Namespace Grasshopper.Kernel.Special

  Public Class GH_JumpObjectAttributes
    Inherits GH_Attributes(Of GH_JumpObject)

#Region "Constructor"
    ''' <summary>
    ''' Bounds in Layout spans 4 * Radius = 48 units around the pivot, which covers the arrow tip at
    ''' 1.6 * Radius = 19.2 units from the centre.
    ''' </summary>
    Const Radius As Integer = 12

    Public Sub New(ByVal owner As GH_JumpObject)
      MyBase.New(owner)
    End Sub
#End Region

#Region "Custom shape and shading"
    ''' <summary>
    ''' Stays empty until the first Objects render, so until then both IsPickRegion overloads and
    ''' the hover test reject every point.
    ''' </summary>
    Private m_shapeBounds As RectangleF

    Protected Overrides Sub Layout()
      ' The pivot is snapped to integer coordinates before the bounds are built around it.
      Pivot = GH_Convert.ToPoint(Pivot)
      Bounds = New RectangleF(Pivot.X - Radius * 2, Pivot.Y - Radius * 2, Radius * 4, Radius * 4)
    End Sub

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      If (Not m_shapeBounds.Contains(point)) Then Return False

      ' Anything inside the circle hits without building a path; only the arrowhead beyond the
      ' circle needs the path test.
      If (GH_GraphicsUtil.Distance(Pivot, point) <= Radius) Then Return True

      Dim pth As GraphicsPath = ArrowPath()
      Dim vis As Boolean = pth.IsVisible(point)
      pth.Dispose()

      Return vis
    End Function

    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      ' A box that fully encloses the shape always selects it, and a box that misses its bounds
      ' never does.
      If (box.Contains(m_shapeBounds)) Then Return True
      If (Not box.IntersectsWith(m_shapeBounds)) Then Return False

      ' For a crossing selection, covering the centre alone is enough.
      If (method = GH_PickBox.Crossing AndAlso box.Contains(Pivot)) Then Return True

      Dim path As GraphicsPath = ArrowPath()
      Dim solv As Boolean = GH_Attributes(Of GH_JumpObject).SolvePathBoxPick(path, box, 1, method)
      path.Dispose()
      Return solv
    End Function

    Private Function IsOnContent(ByVal pt As PointF) As Boolean
      ' The hover radius of 10 is smaller than Radius, so the hover zone sits inside the drawn
      ' disc.
      Return GH_GraphicsUtil.Distance(Pivot, pt) < 10
    End Function

    Public Overrides ReadOnly Property HasInputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property HasOutputGrip() As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)
      e.Icon = Owner.Icon_24x24


      Dim nextJump As GH_JumpObject = Owner.NextJump()
      If (nextJump Is Nothing) Then
        e.Title = "Jump To: Nowhere"
        e.Text = "Isolated jump object"
        e.Description = "This jump object is lonely. " &
                        "You must create a copy before you can jump between them."
        Return
      End If

      If (String.IsNullOrWhiteSpace(nextJump.NickName)) Then
        e.Title = "Jump To: Unnamed"
      Else
        e.Title = "Jump To: " & nextJump.NickName
      End If

      e.Text = "Jump between different locations"
      e.Description = "Double click to jump to the next target in the jump sequence."
    End Sub

    Private m_mouseOverContent As Boolean = False

    ''' <summary>
    ''' Returns True only when the hover state flips, so the canvas repaints once per transition;
    ''' any pressed button clears the hover state.
    ''' </summary>
    Public Overrides Function InvalidateCanvas(ByVal canvas As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As Boolean
      Dim dirty As Boolean

      If (e.Button <> MouseButtons.None) Then
        If (m_mouseOverContent) Then
          m_mouseOverContent = False
          dirty = True
        Else
          dirty = False
        End If

        Return dirty
      End If

      Dim overContent As Boolean = False
      If (m_shapeBounds.Contains(e.CanvasLocation)) Then
        overContent = IsOnContent(e.CanvasLocation)
      End If

      If (overContent = m_mouseOverContent) Then Return False ' State did not change.
      If (m_mouseOverContent) Then
        'State changed from true to false.
        m_mouseOverContent = False
        Return True
      End If

      'State changed from false to true.
      m_mouseOverContent = True
      Return True
    End Function

    Private m_mouseOverFade As New GUI.GH_FadeAnimation(0.5F)

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button <> MouseButtons.Left) Then Return MyBase.RespondToMouseDoubleClick(sender, e)
      ' While ZoomFadeMedium is zero the double click is consumed without jumping.
      If (GH_Canvas.ZoomFadeMedium = 0) Then Return GH_ObjectResponse.Handled

      Dim reverse As Boolean = False
      ' Shift alone or Ctrl alone reverses the direction; holding both matches neither comparison,
      ' so the jump goes forward.
      If (Control.ModifierKeys = Keys.Shift OrElse _
      Control.ModifierKeys = Keys.Control) Then
        reverse = True
      End If


      Dim target As GH_JumpObject = Nothing
      If reverse Then
        target = Owner.PrevJump()
      Else
        target = Owner.NextJump()
      End If

      If (target Is Nothing) Then Return GH_ObjectResponse.Handled
      ' The offset of this object from the view centre is reapplied at the target, so the target
      ' lands at the same screen spot the clicked object occupied.
      Dim Delta_X As Single = sender.Viewport.MidPoint.X - Pivot.X
      Dim Delta_Y As Single = sender.Viewport.MidPoint.Y - Pivot.Y

      Dim d As Double = GH_GraphicsUtil.Distance(Pivot, target.Attributes.Pivot)
      ' ParameterAt maps the distance, as a fraction of four viewport diagonals, linearly onto
      ' 150..2000; e.g. a distance of two diagonals gives 0.5, so 150 + 0.5 * 1850 = 1075, and
      ' anything past four diagonals is clamped to 2000.
      Dim t As Double = Duration.ParameterAt(d / (4 * sender.Viewport.Diagonal))
      t = Math.Max(t, MinDuration)
      t = Math.Min(t, MaxDuration)

      Dim view As New GH_NamedView
      view.Point = target.Attributes.Pivot + New SizeF(Delta_X, Delta_Y)
      view.Type = GH_NamedViewType.center
      view.Zoom = sender.Viewport.Zoom
      view.SetToViewport(sender, CType(t, Integer))

      Return GH_ObjectResponse.Handled
    End Function
#End Region

#Region "Rendering"
    Private Const MinDuration As Integer = 150
    Private Const MaxDuration As Integer = 2000
    Private Duration As New Rhino.Geometry.Interval(MinDuration, MaxDuration)

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As System.Drawing.Graphics, ByVal channel As GH_CanvasChannel)

      If (channel = GH_CanvasChannel.Overlay) Then
        ' The cursor is converted from screen to control coordinates and then into canvas space,
        ' so it can be compared with the pivot.
        Dim cursor_location As PointF = canvas.PointToClient(Cursor.Position)
        cursor_location = canvas.Viewport.UnprojectPoint(cursor_location)

        If (IsOnContent(cursor_location)) Then
          m_mouseOverFade.Evaluate(canvas, 1)
        Else
          m_mouseOverFade.Evaluate(canvas, 0)
        End If

        Dim fade As Integer = m_mouseOverFade.FadeAlpha
        If (fade > 0) Then
          Dim nextJump As GH_JumpObject = Owner.NextJump()
          ' Skip ends the Sub; the Objects branch below cannot run on the Overlay channel anyway.
          If (nextJump Is Nothing) Then GoTo Skip

          Dim ptC As PointF = Pivot
          Dim ptT As PointF = nextJump.Attributes.Pivot
          Dim djp As Pen = New Pen(Color.FromArgb(fade, Color.Black), 2)
          djp.DashPattern = New Single() {2, 2}
          djp.StartCap = LineCap.RoundAnchor
          djp.EndCap = LineCap.RoundAnchor

          graphics.DrawLine(djp, ptC, ptT)
          djp.Dispose()
        End If
      End If

      If (channel = GH_CanvasChannel.Objects) Then

        Dim viewport As GH_Viewport = canvas.Viewport
        ' The object is skipped when its bounds, with a margin of 10, fall outside the view.
        If (viewport.IsVisible(Bounds, 10)) Then
          Dim nextJump As GH_JumpObject = Owner.NextJump()
          Dim path As GraphicsPath = ArrowPath(nextJump)
          ' The cached bounds for picking and hover are refreshed here, 1 unit larger than the
          ' drawn path.
          m_shapeBounds = path.GetBounds()
          m_shapeBounds.Inflate(1, 1)

          Dim inner As New System.Drawing.Drawing2D.GraphicsPath()
          ' The inner disc is the circle shrunk by 2 on each side, leaving a 2-unit ring of the
          ' edge colour visible around it.
          Dim innerA As New System.Drawing.RectangleF(Pivot.X - Radius, Pivot.Y - Radius, Radius * 2, Radius * 2)
          innerA.Inflate(-2, -2)
          inner.AddEllipse(innerA)

          Dim fill As System.Drawing.Brush = Nothing
          Dim fillInner As System.Drawing.Brush = Nothing

          If (Selected) Then
            fill = New SolidBrush(GH_Skin.palette_normal_selected.Edge)
            fillInner = New SolidBrush(GH_Skin.palette_normal_selected.Fill)
          Else
            fill = New SolidBrush(GH_Skin.palette_normal_standard.Edge)
            fillInner = New SolidBrush(GH_Skin.palette_normal_standard.Fill)
          End If

          graphics.FillPath(fill, path)
          graphics.FillPath(fillInner, inner)

          ' An isolated jump gets a plain circle with an X drawn in the edge colour.
          If (nextJump Is Nothing) Then
            Dim pin As New Pen(fill, 2)
            graphics.DrawLine(pin, Pivot.X - 4, Pivot.Y - 4, Pivot.X + 4, Pivot.Y + 4)
            graphics.DrawLine(pin, Pivot.X - 4, Pivot.Y + 4, Pivot.X + 4, Pivot.Y - 4)
            pin.Dispose()
          End If

          fill.Dispose()
          fillInner.Dispose()
          path.Dispose()
          inner.Dispose()
        End If
      End If
Skip:
    End Sub

    Private Function ArrowPath() As GraphicsPath
      Dim nextJump As GH_JumpObject = Owner.NextJump()
      Return ArrowPath(nextJump)
    End Function

    Private Function ArrowPath(ByVal target As GH_JumpObject) As GraphicsPath
      If (target IsNot Nothing) Then Return ArrowPath(Pivot, target.Attributes.Pivot)

      Dim path As New GraphicsPath
      Dim box As New RectangleF(Pivot.X - Radius, Pivot.Y - Radius, Radius * 2, Radius * 2)
      path.AddEllipse(box)
      Return path
    End Function
    ''' <summary>
    ''' The arrow is built pointing along +X and then rotated about the centre toward the target.
    ''' </summary>
    Private Function ArrowPath(ByVal center As PointF, ByVal target As PointF) As GraphicsPath
      Dim path As GraphicsPath = ArrowPath(center)

      ' Canvas Y grows downward, so a target straight below the centre gives 90 degrees, a
      ' clockwise turn on screen.
      Dim theta As Double = Math.Atan2(target.Y - center.Y, target.X - center.X)
      theta = Rhino.RhinoMath.ToDegrees(theta)

      Dim mat As New Matrix
      mat.RotateAt(theta, center)

      path.Transform(mat)
      mat.Dispose()

      Return path
    End Function
    Private Function ArrowPath(ByVal center As PointF) As GraphicsPath
      Dim circRect As New RectangleF(center.X - Radius, center.Y - Radius, Radius * 2, Radius * 2)
      Dim arrowTip As New PointF(center.X + Radius * 1.6F, center.Y)

      ' alpha = atan(4/3) is about 53.13 degrees, so the arc ends sit at (0.6R, ±0.8R). The arc
      ' sweeps about 253.7 degrees and leaves a gap around +X. The line to the tip at 1.6R, plus
      ' CloseFigure back to the arc start, fills that gap with the arrowhead.
      Dim alpha As Single = CType(Rhino.RhinoMath.ToDegrees(Math.Atan(Radius / (0.75 * Radius))), Single)

      Dim path As New GraphicsPath
      path.AddArc(circRect, alpha, 360 - 2 * alpha)
      path.AddLine(path.GetLastPoint(), arrowTip)
      path.CloseFigure()

      Return path
    End Function

#End Region

  End Class

End Namespace
