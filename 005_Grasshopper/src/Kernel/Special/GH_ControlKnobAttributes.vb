' Draws a round knob whose rotation follows the owner's Offset, and lets the user turn it by
' dragging. A left press inside the inner dial starts a drag session held in m_tuneData. Each
' later move while the left button is held turns the change in pointer angle around Center into a
' fraction of a full turn. That fraction is added to the offset saved at the press, and the
' owner's solution is expired. Releasing the left button ends the session. Rendering draws a
' shaded base ring with tick marks, then the dial outline rotated by Offset × 360 degrees, with
' outlines and highlights tied to zoom.
Imports GH_IO.Serialization
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Base
Imports Grasshopper.Documentation
Imports Rhino.Geometry
Imports System.Drawing.Drawing2D

Namespace Grasshopper.Kernel.Special
    Partial Public Class GH_ControlKnobAttributes : Inherits GH_Attributes(Of GH_ControlKnob)
        ''' <summary>
        ''' Non-null only from a left press on the dial until the matching left release, or until a
        ''' move without the left button. While it exists, mouse moves rotate the dial instead of
        ''' falling through to the base behaviour.
        ''' </summary>
        Private m_tuneData As TuningData = Nothing

        ''' <summary>Side of the square the knob fills, in canvas units.</summary>
        Public Const KnobSize As Integer = 60

        Public Sub New(ByVal owner As GH_ControlKnob)
            MyBase.New(owner)
            ' Starts at the origin. Layout later moves the same KnobSize square to Pivot.
            Me.Bounds = New Rectangle(0, 0, KnobSize, KnobSize)
        End Sub

        Public Overrides ReadOnly Property HasInputGrip() As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property HasOutputGrip() As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides ReadOnly Property AllowMessageBalloon() As Boolean
            Get
                Return False
            End Get
        End Property

        Protected Overrides Sub Layout()
            ' The size stays fixed at KnobSize and only the position follows Pivot, so every
            ' derived shape (Center, Radius, DialBounds) stays square and concentric.
            Me.Bounds = GH_Convert.ToRectangle(New RectangleF(Me.Pivot, New SizeF(KnobSize, KnobSize)))
        End Sub

        'Helper stuff
        Private ReadOnly Property Center() As PointF
            Get
                ' Example: Bounds at (100, 40) with size 60 gives a center of (130, 70).
                Dim x As Single = Me.Bounds.Left + (0.5F * Me.Bounds.Width)
                Dim y As Single = Me.Bounds.Top + (0.5F * Me.Bounds.Height)

                Return New PointF(x, y)
            End Get
        End Property
        Private ReadOnly Property Radius() As Single
            Get
                ' Uses only the width, which is correct because Layout keeps the bounds square.
                Return Me.Bounds.Width * 0.5F
            End Get
        End Property
        Private ReadOnly Property BaseBounds() As Rectangle
            Get
                Return GH_Convert.ToRectangle(Me.Bounds)
            End Get
        End Property
        Private ReadOnly Property DialBounds() As Rectangle
            Get
                Dim bB As Rectangle = Me.BaseBounds
                ' Shrinks each side by 10. A 60-wide base gives a 40-wide dial, leaving a 10-unit
                ' outer ring that mouse down and the tooltip treat differently from the dial.
                bB.Inflate(-10, -10)
                Return bB
            End Get
        End Property
        Private ReadOnly Property DialCircle() As Circle
            Get
                Dim dialPlane As Plane = Plane.WorldXY
                dialPlane.OriginX = Me.Center.X
                dialPlane.OriginY = Me.Center.Y
                ' The radius is a fixed 50, not derived from Bounds, on a world XY plane moved to
                ' Center.
                Return New Circle(dialPlane, 50)
            End Get
        End Property

        Public Overrides Function IsPickRegion(ByVal point As System.Drawing.PointF) As Boolean
            ' Tests the ellipse inscribed in Bounds, so clicks in the square's corners miss the
            ' knob.
            Return GH_GraphicsUtil.IsPointInEllipse(Me.Bounds, point)
        End Function
        Public Overrides Function IsPickRegion(ByVal box As System.Drawing.RectangleF, ByVal method As GH_PickBox) As Boolean
            Select Case method
                Case GH_PickBox.Window
                    Return box.Contains(Me.Bounds)
                Case GH_PickBox.Crossing
                    ' The box point closest to the center lies within Radius exactly when the disc
                    ' touches the box. Example: center (130, 70), radius 30, box starting at x =
                    ' 155 gives closest point (155, 70), distance 25, so the knob is picked.
                    Dim cP As PointF = GH_GraphicsUtil.BoxClosestPoint(Me.Center, box)
                    Dim nD As Single = GH_GraphicsUtil.Distance(cP, Me.Center)
                    Return (nD <= Me.Radius)
                Case Else
                    Return False
            End Select
        End Function

        Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            ' Any leftover session is dropped first, so a right click or a click on the outer ring
            ' leaves no drag active.
            Me.m_tuneData = Nothing
            If (e.Button = MouseButtons.Left) AndAlso GH_GraphicsUtil.IsPointInEllipse(Me.DialBounds, e.CanvasLocation) Then
                Me.m_tuneData = New TuningData
                Me.m_tuneData.InitialOffset = Me.Owner.Offset
                Me.m_tuneData.CurrentOffset = 0
                ' Seeds both stacks with the press point, so the first move has a previous angle
                ' to compare against.
                Me.m_tuneData.GrowTrack(e.CanvasLocation, Me.Center)

                ' Capture routes the following moves and the release to this object until Release
                ' is returned.
                Return GH_ObjectResponse.Capture
            End If

            Return MyBase.RespondToMouseDown(sender, e)
        End Function
        Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If e.Button = MouseButtons.Left Then
                If Me.m_tuneData IsNot Nothing Then

                    ' A track count of 1 means this is the first move since the press. Exactly one
                    ' undo record is therefore made per drag, before the offset first changes.
                    If Me.m_tuneData.TuneTrack.Count = 1 Then
                        Me.Owner.RecordUndoEvent("Dial Change")
                    End If

                    Dim a1 As Double = Me.m_tuneData.TuneAngles.Peek
                    Me.m_tuneData.GrowTrack(e.CanvasLocation, Me.Center)
                    Dim a2 As Double = Me.m_tuneData.TuneAngles.Peek
                    Dim AD As Double = a2 - a1
                    ' Wraps the raw difference into [-π, π] so crossing the 0/2π seam counts as a
                    ' small step. Example: moving from 6.2 to 0.1 rad gives a raw -6.1, which
                    ' becomes about +0.18.
                    If AD > Math.PI Then AD -= (2 * Math.PI)
                    If AD < -Math.PI Then AD += (2 * Math.PI)
                    ' Converts the angle change to a fraction of a turn. For example, a quarter
                    ' turn (π/2) adds 0.25.
                    Me.m_tuneData.CurrentOffset += Convert.ToDecimal(AD / (2 * Math.PI))
                    ' Always rebuilt from the offset saved at the press plus the summed turns. The
                    ' sum is not wrapped here, so several turns give values beyond one.
                    Me.Owner.Offset = Me.m_tuneData.InitialOffset + Me.m_tuneData.CurrentOffset
                    Me.Owner.ExpireSolution(True)

                    Return GH_ObjectResponse.Handled
                End If
            Else
                ' A move without the left button held discards any session, so a later move cannot
                ' keep turning the dial.
                Me.m_tuneData = Nothing
            End If

            Return MyBase.RespondToMouseMove(sender, e)
        End Function
        Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If (e.Button = MouseButtons.Left) AndAlso (Me.m_tuneData IsNot Nothing) Then
                Me.m_tuneData = Nothing
                sender.Invalidate()
                ' Ends the capture begun in RespondToMouseDown, after a redraw of the final state
                ' has been requested.
                Return GH_ObjectResponse.Release
            End If

            Return MyBase.RespondToMouseUp(sender, e)
        End Function
        Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)
            MyBase.SetupTooltip(point, e)

            ' Uses the same DialBounds test as RespondToMouseDown, so the hint matches what a
            ' press there would do.
            If GH_GraphicsUtil.IsPointInEllipse(Me.DialBounds, point) Then
                e.Text &= " (click here to rotate dial)"
            ElseIf GH_GraphicsUtil.IsPointInEllipse(Me.BaseBounds, point) Then
                e.Text &= " (click here to move dial)"
            End If
        End Sub


        Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As System.Drawing.Graphics, ByVal channel As GH_CanvasChannel)
            Select Case channel
                Case GH_CanvasChannel.Objects
                    If canvas.Viewport.IsVisible(Me.Bounds, 10) = False Then Return
                    GH_CapsuleRenderEngine.RenderOutputGrip(graphics, canvas.Viewport.Zoom, Me.OutputGrip, True)
                    ' The base is painted first so the dial, drawn next, sits on top of it.
                    Me.DrawBase(graphics, canvas.Viewport.Zoom, Me.BaseBounds)
                    Me.DrawDial(graphics, canvas.Viewport.Zoom, Me.DialBounds)

            End Select
        End Sub

        Private Sub DrawBase(ByVal graphics As System.Drawing.Graphics, ByVal zoom As Single, ByVal box As Rectangle)
            Dim edgeColour As Color = If(Me.Selected, GH_Skin.palette_normal_selected.m_edge, GH_Skin.palette_normal_standard.m_edge)
            Dim meshcolor1 As Color = If(Me.Selected, GH_Skin.palette_normal_selected.m_fill, GH_Skin.palette_normal_standard.m_fill)
            ' The fill runs vertically from the palette fill colour to an 80 % scaled copy of it.
            Dim meshcolor2 As Color = GH_GraphicsUtil.ScaleColour(meshcolor1, 0.8)
            Dim fillBrush As New Drawing2D.LinearGradientBrush(box, meshcolor1, meshcolor2, Drawing2D.LinearGradientMode.Vertical)
            fillBrush.WrapMode = Drawing2D.WrapMode.TileFlipXY
            graphics.FillEllipse(fillBrush, box)
            fillBrush.Dispose()

            Dim alpha5 As Integer = GH_GraphicsUtil.BlendInteger(0.8, 1, 0, 30, zoom)
            ' The extra outlines here are drawn only when the zoom-blended alpha exceeds 5.
            ' Otherwise they are skipped.
            If alpha5 > 5 Then
                Dim pen5 As New Pen(Color.FromArgb(alpha5, edgeColour), 3)
                graphics.DrawEllipse(pen5, box)
                pen5.Dispose()
            End If

            Dim alpha4 As Integer = GH_GraphicsUtil.BlendInteger(0.5, 1, 0, 70, zoom)
            If alpha4 > 5 Then
                Dim gradientPen As Pen = New Pen(Color.FromArgb(alpha4, edgeColour))
                Dim midX As Double = box.Left + (0.5 * box.Width)
                Dim midY As Double = box.Top + (0.5 * box.Height)

                Dim dialRadius As Double = box.Width * 0.5
                ' Draws 72 ticks, one every 5 degrees, measured clockwise from the top: x uses sin
                ' and y subtracts cos. Every 30 degrees (12 ticks) a tick is 6 units long instead
                ' of 4. Example: j = 90 puts the outer end at (midX + r, midY), the right side.
                For j As Integer = 0 To 360 - 1 Step 5
                    Dim theta As Double = (2 * Math.PI * j) / 360
                    Dim xt As Single = Convert.ToSingle(midX + (dialRadius * Math.Sin(theta)))
                    Dim yt As Single = Convert.ToSingle(midY - (dialRadius * Math.Cos(theta)))
                    If j Mod 30 = 0 Then
                        Dim xi As Single = Convert.ToSingle(midX + ((dialRadius - 6) * Math.Sin(theta)))
                        Dim yi As Single = Convert.ToSingle(midY - ((dialRadius - 6) * Math.Cos(theta)))

                        graphics.DrawLine(gradientPen, xt, yt, xi, yi)
                    Else
                        Dim xi As Single = Convert.ToSingle(midX + ((dialRadius - 4) * Math.Sin(theta)))
                        Dim yi As Single = Convert.ToSingle(midY - ((dialRadius - 4) * Math.Cos(theta)))
                        graphics.DrawLine(gradientPen, xt, yt, xi, yi)
                    End If
                Next
                gradientPen.Dispose()
            End If

            Dim alpha0 As Integer = GH_GraphicsUtil.BlendInteger(0.5, 1, 0, 180, zoom)
            If (alpha0 > 5) Then

                Dim inner As Rectangle = box
                ' The 2-wide highlight is drawn one unit inside the edge. It fades from alpha0
                ' white at the top to transparent at the bottom.
                inner.Inflate(-1, -1)
                Dim gradientBrush As Drawing2D.LinearGradientBrush = New Drawing2D.LinearGradientBrush(box, Color.FromArgb(alpha0, Color.White), Color.FromArgb(0, Color.White), Drawing2D.LinearGradientMode.Vertical)
                gradientBrush.WrapMode = Drawing2D.WrapMode.TileFlipXY
                Dim pen3 = New Pen(gradientBrush, 2)
                graphics.DrawEllipse(pen3, inner)

                gradientBrush.Dispose()
                pen3.Dispose()
            End If
            ' The thin edge is drawn last so it stays crisp over the highlights.
            Dim p1 As Pen = New Pen(edgeColour)
            graphics.DrawEllipse(p1, box)
            p1.Dispose()
        End Sub
        Private Sub DrawDial(ByVal graphics As System.Drawing.Graphics, ByVal zoom As Single, ByVal box As Rectangle)
            ' KnobSize doubles as the grey level here, giving RGB(60, 60, 60). The fill runs from
            ' this grey at the top to the lighter 80 grey at the bottom.
            Dim color2 As Color = Color.FromArgb(KnobSize, KnobSize, KnobSize)
            Dim color1 As Color = Color.FromArgb(80, 80, 80)

            Dim isSelected As Boolean = Me.Selected

            ' The path comes back already rotated by Offset and is disposed at the end of this
            ' method.
            Dim dp As Drawing.Drawing2D.GraphicsPath = Me.DialPath(box)

            Dim lgBrush As New Drawing2D.LinearGradientBrush(box, color2, color1, Drawing2D.LinearGradientMode.Vertical)
            lgBrush.WrapMode = Drawing2D.WrapMode.TileFlipXY
            graphics.FillPath(lgBrush, dp)
            lgBrush.Dispose()

            Dim alpha4 As Integer = GH_GraphicsUtil.BlendInteger(0.8, 1.0, 0, 30, zoom)
            If alpha4 > 5 Then
                Dim pp As New Pen(Color.FromArgb(alpha4, Color.Black), 3)
                pp.LineJoin = Drawing2D.LineJoin.Round
                graphics.DrawPath(pp, dp)
                pp.Dispose()
            End If

            Dim alpha0 As Integer = GH_GraphicsUtil.BlendInteger(0.5, 1.0, 0, 200, zoom)
            If (alpha0 > 5) Then
                Dim sp1 As New Drawing2D.LinearGradientBrush(box, Color.FromArgb(alpha0, Color.White), Color.FromArgb(0, Color.White), Drawing2D.LinearGradientMode.Vertical)
                sp1.WrapMode = Drawing2D.WrapMode.TileFlipXY
                Dim gradientPen As New Pen(sp1, 4)
                ' Only the band from 60 % to 100 % across the 4-unit pen width is drawn, a
                ' 1.6-unit stripe.
                gradientPen.CompoundArray = New Single() {0.6F, 1}
                gradientPen.LineJoin = Drawing2D.LineJoin.Round
                graphics.DrawPath(gradientPen, dp)
                sp1.Dispose()
                gradientPen.Dispose()
            End If

            graphics.DrawPath(Pens.Black, dp)
            dp.Dispose()
        End Sub
        Private Function DialPath(ByVal box As Rectangle) As Drawing2D.GraphicsPath
            Dim gp As New Drawing2D.GraphicsPath
            ' The pointer tip sits 6 units above the top centre of the box.
            Dim p As New PointF(box.Left + (box.Width * 0.5F), box.Top - 6.0F)
            Dim a As Single = 6.0F
            ' GDI+ angles run clockwise from +x, so 270 is the top. The arc starts 6° past the top
            ' and sweeps 348°. The line to p and CloseFigure then join both arc ends to the tip,
            ' forming an upward pointer when Offset is 0.
            gp.AddArc(box, 270.0F + a, 360.0F - (2.0F * a))
            gp.AddLine(gp.GetLastPoint, p)
            gp.CloseFigure()

            'Rotate the path to the current offset
            Dim mx As New Drawing2D.Matrix
            ' Offset counts turns, so 0.25 becomes a 90° rotation, which is clockwise on the
            ' y-down canvas. The rotation is about Center, which is also the centre of the dial
            ' box.
            mx.RotateAt(Convert.ToSingle(Me.Owner.Offset) * 360.0F, Me.Center)
            gp.Transform(mx)

            Return gp
        End Function

        Private Class TuningData
            Public Property InitialOffset As Decimal
            Public Property CurrentOffset As Decimal = 0
            ''' <summary>
            ''' Both stacks gain one entry per GrowTrack call. The drag code reads only
            ''' TuneTrack.Count and the top of TuneAngles.
            ''' </summary>
            Public Property TuneTrack As Stack(Of PointF)
            Public Property TuneAngles As Stack(Of Double)

            Public Sub New()
                Me.TuneTrack = New Stack(Of PointF)
                Me.TuneAngles = New Stack(Of Double)
            End Sub

            Public Sub GrowTrack(ByVal point As PointF, ByVal center As PointF)
                ' Atan2 returns (-π, π], which is shifted into [0, 2π). With y pointing down, a
                ' point right of center gives 0 and a point below gives π/2.
                Dim angle As Double = Math.Atan2(point.Y - center.Y, point.X - center.X)
                If angle < 0 Then angle += (2 * Math.PI)
                Me.TuneTrack.Push(point)
                Me.TuneAngles.Push(angle)
            End Sub

        End Class
    End Class
End Namespace
