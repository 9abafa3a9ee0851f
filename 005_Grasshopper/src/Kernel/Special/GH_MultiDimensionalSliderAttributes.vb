' Draws and drives a square canvas control for a slider whose value is a point, with X and Y kept
' in the 0..1 range. Layout builds a cached GH_2DLayout that maps the value into a pixel plane.
' ExpireLayout discards that layout together with the cached capsule, so both are rebuilt before
' the next render. A left press on one of three grips captures the mouse in DragStart. The first
' move then decides which grip is dragged and records one undo event, later moves turn pixel
' offsets from the press point into new clamped values, and mouse up releases. The 3D layout and
' rendering bodies are empty.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Attributes
Imports Rhino.Geometry
Imports Grasshopper.Kernel

Namespace Grasshopper.Kernel.Special
    Public Class GH_MultiDimensionalSliderAttributes
        Inherits GH_ResizableAttributes(Of GH_MultiDimensionalSlider)

        ''' <summary>
        ''' DragStart means a grip was pressed; which grip it was is decided on the first mouse
        ''' move.
        ''' </summary>
        Private Enum DragMode
            None
            DragStart
            Grip
            GripX
            GripY
            GripZ
        End Enum

        ''' <summary>
        ''' Pixel geometry for the 2D mode, rebuilt by Layout2D from the current value.
        ''' </summary>
        Private Class GH_2DLayout
            Public ReadOnly Property XY_Grip_Box() As RectangleF
                Get
                    ' 10x10 box centred on the point grip.
                    Return New RectangleF(m_xy_grip.X - 5, m_xy_grip.Y - 5, 10, 10)
                End Get
            End Property
            Public ReadOnly Property X_Grip_Box() As RectangleF
                Get
                    ' Box hanging just below the plane's bottom edge, under the X triangle drawn
                    ' by TriangleGrip.
                    Return New RectangleF(m_x_grip.X - 5, m_x_grip.Y, 10, 10)
                End Get
            End Property
            Public ReadOnly Property Y_Grip_Box() As RectangleF
                Get
                    ' Box just left of the plane's left edge, beside the Y triangle.
                    Return New RectangleF(m_y_grip.X - 10, m_y_grip.Y - 5, 10, 10)
                End Get
            End Property

            Public m_xy_plane As RectangleF
            Public m_xy_grip As PointF
            Public m_x_grip As PointF
            Public m_y_grip As PointF
        End Class

        Private Class GH_3DLayout
        End Class

        Private m_drag As DragMode = DragMode.None
        ''' <summary>
        ''' Value at mouse down. Drag offsets are applied to this value, not to the value after the
        ''' previous move.
        ''' </summary>
        Private m_drag_start As Point3d = Point3d.Unset
        ''' <summary>
        ''' Canvas point of the press. It is used both to pick the grip and as the origin of the
        ''' drag offset.
        ''' </summary>
        Private m_drag_point As PointF
        Const grip_size As Integer = 5

        Private m_2d As GH_2DLayout
        Private m_3d As GH_3DLayout

        Private m_ui_box As GH_Capsule

        Public Sub New(ByVal owner As GH_MultiDimensionalSlider)
            MyBase.New(owner)
            Bounds = New Rectangle(0, 0, 200, 200)
        End Sub

        Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            ' The press only records where it happened and the start value. The grip kind is
            ' resolved in RespondToMouseMove by testing this same point.
            If e.Button = MouseButtons.Left Then
                m_drag_point = e.CanvasLocation
                m_drag_start = Owner.Value
                If Not (m_2d Is Nothing) Then
                    If m_2d.XY_Grip_Box.Contains(e.CanvasLocation) Then
                        m_drag = DragMode.DragStart
                        Return GH_ObjectResponse.Capture
                    End If

                    If m_2d.X_Grip_Box.Contains(e.CanvasLocation) Then
                        m_drag = DragMode.DragStart
                        Return GH_ObjectResponse.Capture
                    End If

                    If m_2d.Y_Grip_Box.Contains(e.CanvasLocation) Then
                        m_drag = DragMode.DragStart
                        Return GH_ObjectResponse.Capture
                    End If
                End If
            End If
            ' Presses outside the grips, other buttons, or presses made before any 2D layout
            ' exists go to the base implementation.
            Return MyBase.RespondToMouseDown(sender, e)
        End Function
        Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If m_drag = DragMode.DragStart Then
                ' Without a layout the grip can't be resolved, so the capture is released.
                If m_2d Is Nothing Then Return GH_ObjectResponse.Release

                ' The checks run in order and later hits overwrite earlier ones, so where boxes
                ' overlap GripY beats GripX, which beats Grip. With Y at 0 the point box (py±5)
                ' overlaps the X box below the bottom edge, and a press there drags X only.
                If m_2d.XY_Grip_Box.Contains(m_drag_point) Then
                    m_drag = DragMode.Grip
                End If

                If m_2d.X_Grip_Box.Contains(m_drag_point) Then
                    m_drag = DragMode.GripX
                End If

                If m_2d.Y_Grip_Box.Contains(m_drag_point) Then
                    m_drag = DragMode.GripY
                End If

                ' Runs once per drag, on leaving DragStart, so the autosave and the undo record
                ' see the value before the first change.
                If m_drag <> DragMode.DragStart Then
                    Owner.TriggerAutoSave(GH_AutoSaveTrigger.object_generic)
                    Owner.RecordUndoEvent("2D Grip drag")
                End If
            End If

            Select Case m_drag
                Case DragMode.Grip, DragMode.GripX, DragMode.GripY, DragMode.GripZ
                    Dim dx As Double = e.CanvasX - m_drag_point.X
                    Dim dy As Double = e.CanvasY - m_drag_point.Y

                    ' Screen Y grows downward while the value's Y grows upward.
                    dy *= -1

                    If Owner.SliderMode = GH_MDSliderMode._2d Then

                        Dim width As Double = m_2d.m_xy_plane.Width
                        Dim height As Double = m_2d.m_xy_plane.Height

                        ' Pixel offsets become fractions of the plane. With 200x200 bounds the
                        ' plane is 164 wide (6 and 12 pixel insets per side), so a 41 pixel move
                        ' right adds 0.25 and a start X of 0.5 becomes 0.75.
                        dx /= width
                        dy /= height

                        Dim x As Double = m_drag_start.X + dx
                        Dim y As Double = m_drag_start.Y + dy

                        ' Axis grips lock the other coordinate to its start value.
                        If m_drag = DragMode.GripX Then y = m_drag_start.Y
                        If m_drag = DragMode.GripY Then x = m_drag_start.X

                        ' Clamped to the unit square, so dragging past an edge pins the value at
                        ' that edge.
                        If x < 0.0 Then x = 0.0
                        If x > 1.0 Then x = 1.0
                        If y < 0.0 Then y = 0.0
                        If y > 1.0 Then y = 1.0

                        ' If clamping leaves the value unchanged, the solution is not expired.
                        If Owner.Value.X = x AndAlso Owner.Value.Y = y Then Return GH_ObjectResponse.Handled

                        ' Z is carried over unchanged.
                        Owner.Value = New Point3d(x, y, Owner.Value.Z)
                        Owner.ExpireSolution(True)

                        Return GH_ObjectResponse.Handled
                    End If
            End Select

            Return MyBase.RespondToMouseMove(sender, e)
        End Function
        Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            ' Any drag state is reset and the capture released, including a press that never moved
            ' (still DragStart).
            If m_drag <> DragMode.None Then
                m_drag = DragMode.None

                Return GH_ObjectResponse.Release
            End If

            Return MyBase.RespondToMouseUp(sender, e)
        End Function
        Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If (e.Button = MouseButtons.Left) Then
                ' A left double-click opens the slider's settings instead of running the base
                ' behaviour.
                Owner.DisplaySliderSettings()
                Return GH_ObjectResponse.Handled
            End If

            Return MyBase.RespondToMouseDoubleClick(sender, e)
        End Function

        Public Overrides ReadOnly Property HasInputGrip() As Boolean
            Get
                ' No input grip: the control only feeds its value out through the output grip.
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property HasOutputGrip() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overrides ReadOnly Property MinimumSize As Size
            Get
                Return New Size(100, 100)
            End Get
        End Property

        Protected Overrides ReadOnly Property SizingBorders As Padding
            Get
                ' Six pixels of resize border, the same inset that SliderBounds uses.
                Return New Padding(6)
            End Get
        End Property
        ''' <summary>
        ''' Disposes the capsule and drops both layouts. PrepareForRender rebuilds the capsule only
        ''' when it is Nothing, so clearing it here is what lets a new size reach the drawn shape.
        ''' </summary>
        Public Overrides Sub ExpireLayout()
            MyBase.ExpireLayout()

            If (Not m_ui_box Is Nothing) Then m_ui_box.Dispose()
            m_ui_box = Nothing

            m_2d = Nothing
            m_3d = Nothing


        End Sub

        Protected Overrides Sub Layout()

            Dim bnd As RectangleF = Me.Bounds
            ' Anchors the box at the pivot and enforces the 100x100 minimum before the mode layout
            ' is built.
            bnd.Location = Me.Pivot
            bnd.Width = Math.Max(bnd.Width, MinimumSize.Width)
            bnd.Height = Math.Max(bnd.Height, MinimumSize.Height)
            Me.Bounds = GH_Convert.ToRectangle(bnd)

            If Owner.SliderMode = GH_MDSliderMode._2d Then
                Layout2D()
            Else
                Layout3D()
            End If

        End Sub

        Private ReadOnly Property SliderBounds() As RectangleF
            Get
                Dim sliderR As RectangleF = Me.Bounds
                ' The area inside the 6 pixel resize border.
                sliderR.Inflate(-6, -6)
                Return sliderR
            End Get
        End Property

        Private Sub Layout2D()
            m_2d = New GH_2DLayout()

            m_2d.m_xy_plane = SliderBounds
            ' The value plane sits 12 pixels further in, leaving room for the grip triangles and
            ' boxes outside it.
            m_2d.m_xy_plane.Inflate(-12, -12)

            Dim px As Single, py As Single
            EvaluateBox(m_2d.m_xy_plane, Owner.Value.X, Owner.Value.Y, px, py)

            m_2d.m_xy_grip = New PointF(px, py)
            ' The X grip sits on the bottom edge under the point; the Y grip sits on the left edge
            ' level with it.
            m_2d.m_x_grip = New PointF(px, m_2d.m_xy_plane.Bottom)
            m_2d.m_y_grip = New PointF(m_2d.m_xy_plane.Left, py)
        End Sub

        Private Sub Layout3D()

        End Sub

        ''' <summary>
        ''' Maps a 0..1 value pair to pixels in the box, with Y flipped; this is the inverse of the
        ''' drag maths in RespondToMouseMove. For bounds at the origin the plane has X 18, width 164
        ''' and bottom 182, so x=0.5 and y=0.25 give (100, 141).
        ''' </summary>
        Private Sub EvaluateBox(ByVal box As RectangleF, ByVal x As Double, ByVal y As Double, ByRef px As Single, ByRef py As Single)
            x = box.X + x * box.Width
            y = box.Bottom - y * box.Height

            px = Convert.ToSingle(x)
            py = Convert.ToSingle(y)
        End Sub

        Protected Overrides Sub PrepareForRender(ByVal canvas As GH_Canvas)
            MyBase.PrepareForRender(canvas)

            ' Built once per layout; ExpireLayout clears it.
            If (m_ui_box Is Nothing) Then
                m_ui_box = GH_Capsule.CreateCapsule(Me.Bounds, GH_Palette.Hidden, grip_size, 30)
                m_ui_box.AddOutputGrip(Me.OutputGrip.Y)
            End If
        End Sub
        Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As System.Drawing.Graphics, ByVal channel As GH_CanvasChannel)

            ' Only the Objects channel is drawn.
            If (channel = GH_CanvasChannel.Wires) Then Return
            If (channel <> GH_CanvasChannel.Objects) Then Return

            ' Skips drawing when the bounds, grown by 10, are off screen.
            If (Not canvas.Viewport.IsVisible(Me.Bounds, 10)) Then Return

            ' Draw order: capsule first, then the translucent slider area, the mode content, and
            ' finally the shadow and outline on top.
            m_ui_box.Render(graphics, Me.Selected, Me.Owner.Locked, True)

            Dim SL As Rectangle = GH_Convert.ToRectangle(SliderBounds)
            Using fill As New SolidBrush(Color.FromArgb(100, Color.White))
                graphics.FillRectangle(fill, SL)
            End Using

            If Owner.SliderMode = GH_MDSliderMode._2d Then
                Render2D(graphics)
            Else
                Render3D(graphics)
            End If

            GH_GraphicsUtil.ShadowRectangle(graphics, SL, 10, 50)
            graphics.DrawRectangle(Pens.Black, SL)

        End Sub

        Private Sub Render2D(ByVal G As Graphics)

            GH_GraphicsUtil.Grid(G, m_2d.m_xy_plane, 10)


            Dim dashPen As New Pen(Color.Black, 1.0F)
            dashPen.DashPattern = New Single() {2.0F, 2.0F}
            G.DrawRectangle(dashPen, GH_Convert.ToRectangle(m_2d.m_xy_plane))
            dashPen.Dispose()

            Dim px As Single, py As Single
            EvaluateBox(m_2d.m_xy_plane, Owner.Value.X, Owner.Value.Y, px, py)

            ' Region between the plane's lower-left corner and the current point, shaded with two
            ' crossing white gradients.
            Dim pLock As RectangleF = RectangleF.FromLTRB(m_2d.m_xy_plane.X, py, px, m_2d.m_xy_plane.Bottom)

            ' Skipped when the region is half a pixel or less wide or high, for example when X or
            ' Y is 0, so no gradient brush is built over a degenerate rectangle.
            If (pLock.Width > 0.5) AndAlso (pLock.Height > 0.5) Then

                Dim LGB As LinearGradientBrush

                LGB = New LinearGradientBrush(pLock, Color.FromArgb(1, Color.White), Color.FromArgb(200, Color.White), LinearGradientMode.Horizontal)
                LGB.WrapMode = WrapMode.TileFlipXY
                G.FillRectangle(LGB, pLock)
                LGB.Dispose()

                LGB = New LinearGradientBrush(pLock, Color.FromArgb(200, Color.White), Color.FromArgb(1, Color.White), LinearGradientMode.Vertical)
                LGB.WrapMode = WrapMode.TileFlipXY
                G.FillRectangle(LGB, pLock)
                LGB.Dispose()

                G.DrawRectangle(Pens.Black, GH_Convert.ToRectangle(pLock))

            End If

            ' Triangles marking the value along the bottom edge (left to right) and the left edge
            ' (bottom to top).
            Dim gripX As GraphicsPath = TriangleGrip(New PointF(m_2d.m_xy_plane.Left, m_2d.m_xy_plane.Bottom), New PointF(m_2d.m_xy_plane.Right, m_2d.m_xy_plane.Bottom), Owner.Value.X, 5.0F)
            Dim gripY As GraphicsPath = TriangleGrip(New PointF(m_2d.m_xy_plane.X, m_2d.m_xy_plane.Bottom), New PointF(m_2d.m_xy_plane.X, m_2d.m_xy_plane.Top), Owner.Value.Y, 5.0F)

            G.FillPath(Brushes.Black, gripX)
            G.FillPath(Brushes.Black, gripY)

            ' The point grip is drawn as a black disc with a white centre inset by 2 pixels.
            G.FillEllipse(Brushes.Black, m_2d.XY_Grip_Box)
            G.FillEllipse(Brushes.White, RectangleF.Inflate(m_2d.XY_Grip_Box, -2, -2))

            ' The label shows Owner.X and Owner.Y with one or two decimals, tagged at the point
            ' grip.
            Dim txt As String = String.Format("{0:0.0#} ; {1:0.0#}", Owner.X, Owner.Y)
            GH_GraphicsUtil.RenderBalloonTag(G, txt, New PointF(px, py), m_2d.m_xy_plane)

        End Sub
        Private Sub Render3D(ByVal G As Graphics)

        End Sub

        ''' <summary>
        ''' Builds a triangle whose tip sits at parameter t along pA to pB, with a base 2*size wide
        ''' lying 2*size away. The offset uses (Dy, Dx), which points down for a left-to-right edge
        ''' and left for a bottom-to-top edge. For the edge (18,182) to (182,182), t=0.5 and size 5,
        ''' the tip is (100,182) and the base runs from (95,192) to (105,192), inside X_Grip_Box.
        ''' </summary>
        Private Function TriangleGrip(ByVal pA As PointF, ByVal pB As PointF, ByVal t As Double, ByVal size As Single) As GraphicsPath
            Dim Dx As Single = (pB.X - pA.X)
            Dim Dy As Single = (pB.Y - pA.Y)
            Dim Len As Single = Convert.ToSingle(Math.Sqrt(Dx * Dx + Dy * Dy))
            Dim p As New PointF(Convert.ToSingle(pA.X + t * Dx), Convert.ToSingle(pA.Y + t * Dy))

            ' Unit direction; pA and pB must differ, or Len is zero.
            Dx /= Len
            Dy /= Len

            Dim p0 As New PointF(p.X + Dy * 2 * size, p.Y + Dx * 2 * size)
            Dim p1 As New PointF(p0.X + size * Dx, p0.Y + size * Dy)
            Dim p2 As New PointF(p0.X - size * Dx, p0.Y - size * Dy)

            Dim path As New GraphicsPath
            path.AddLines(New PointF() {p, p1, p2, p})
            Return path
        End Function
    End Class

End Namespace
