' Lays out, draws and handles mouse input for the round knob of a GH_DialKnob. A left press on the
' small grip circle starts a TuningData record; each later drag point adds an angle around the
' knob centre, the unwrapped angle sum becomes a turn count, and the owner's Value is set to the
' press-time value plus turns times Range, then rounded, clamped and expired if it changed.
' Releasing the button, or moving without it, discards the record. Rendering draws, in order, the
' output grip, the ticked base disc, the notched dial and its grip rotated to the owner's Angle,
' and the value text.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Canvas.Collections
Imports Grasshopper.Kernel
Imports Rhino

Namespace Grasshopper.Kernel.Special
  Public Class GH_DialKnobAttributes
    Inherits GH_Attributes(Of GH_DialKnob)

    Public Sub New(ByVal owner As GH_DialKnob)
      MyBase.New(owner)
      ' Bounds is a KnobSize square, which Radius and the ellipse tests rely on; Layout keeps that
      ' size and only moves it to Pivot.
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
      Me.Bounds = GH_Convert.ToRectangle(New RectangleF(Me.Pivot, New Size(KnobSize, KnobSize)))
    End Sub

#Region "Properties"
    Private ReadOnly Property Center() As PointF
      Get
        Dim x As Single = (Me.Bounds.Left + 0.5F * Me.Bounds.Width)
        Dim y As Single = (Me.Bounds.Top + 0.5F * Me.Bounds.Height)
        Return New PointF(x, y)
      End Get
    End Property
    Private ReadOnly Property Radius() As Single
      Get
        Return (Me.Bounds.Width * 0.5F)
      End Get
    End Property
    Private ReadOnly Property BaseBounds() As Rectangle
      Get
        Return GH_Convert.ToRectangle(Me.Bounds)
      End Get
    End Property
    ''' <summary>
    ''' The dial sits 12 pixels inside the base on every side, leaving the ring where DrawBase
    ''' places its ticks.
    ''' </summary>
    Private ReadOnly Property DialBounds() As Rectangle
      Get
        Dim bounds As Rectangle = Me.BaseBounds
        bounds.Inflate(-12, -12)
        Return bounds
      End Get
    End Property
#End Region

#Region "Interaction"
    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      Return GH_GraphicsUtil.IsPointInEllipse(Me.Bounds, point)
    End Function
    ''' <summary>
    ''' Window selection needs the whole square inside the box; crossing selection tests the circle,
    ''' since the box point nearest the centre lies within the radius exactly when box and disc
    ''' overlap. Other pick methods select nothing.
    ''' </summary>
    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      Select Case (method)
        Case GH_PickBox.Window
          Return box.Contains(Me.Bounds)

        Case GH_PickBox.Crossing
          Dim p_closest As PointF = GH_GraphicsUtil.BoxClosestPoint(Me.Center, box)
          Dim d_closest As Single = GH_GraphicsUtil.Distance(p_closest, Me.Center)
          Return (d_closest <= Me.Radius)
      End Select
      Return False
    End Function
    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      m_tuneData = Nothing
      If (e.Button = MouseButtons.Left) Then
        Dim grip_dial As RectangleF = Me.DialGrip(Me.DialBounds)
        ' The grip is a 12-pixel circle; a 5-pixel band around it swallows the click without
        ' starting a drag, so a near miss neither turns the dial nor falls through to the base
        ' handling.
        Dim grip_base As RectangleF = grip_dial : grip_base.Inflate(5.0F, 5.0F)
        If (GH_GraphicsUtil.IsPointInEllipse(grip_dial, e.CanvasLocation)) Then
          m_tuneData = New TuningData()
          m_tuneData.InitialValue = Me.Owner.Value
          ' The press point becomes the first track entry, so the first move produces a two-point
          ' track and one angle step.
          m_tuneData.GrowTrack(e.CanvasLocation, Me.Center)
          Return GH_ObjectResponse.Capture
        ElseIf (GH_GraphicsUtil.IsPointInEllipse(grip_base, e.CanvasLocation)) Then
          Return GH_ObjectResponse.Handled
        End If
      End If
      Return MyBase.RespondToMouseDown(sender, e)
    End Function
    Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = MouseButtons.Left) Then
        If (m_tuneData IsNot Nothing) Then
          ' A track with one entry means this is the first move since the press, so a single undo
          ' record covers the whole drag.
          If (m_tuneData.Track.Count = 1) Then
            Me.Owner.RecordUndoEvent("Dial Change")
          End If

          m_tuneData.GrowTrack(e.CanvasLocation, Me.Center)

          Dim turns As Double = m_tuneData.TotalTurns()
          Dim t_old As Decimal = Me.Owner.Value
          ' Value is recomputed from the press-time value on each move rather than stepped, so
          ' rounding does not pile up; initial 0.25, Range 1 and a quarter turn clockwise on
          ' screen give 0.5.
          Me.Owner.Value = m_tuneData.InitialValue + turns * Me.Owner.Range
          Me.Owner.RepairValue()
          ' Expiry happens only when repair leaves a different value, so dragging past a clamped
          ' bound does not re-solve.
          If (Me.Owner.Value <> t_old) Then Me.Owner.ExpireSolution(True)
          Return GH_ObjectResponse.Handled
        End If
      Else
        ' Moving without the left button held discards any track left from an earlier press.
        m_tuneData = Nothing
      End If
      Return MyBase.RespondToMouseMove(sender, e)
    End Function
    Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = MouseButtons.Left) Then
        If (m_tuneData IsNot Nothing) Then
          m_tuneData = Nothing
          sender.Invalidate()
          Return GH_ObjectResponse.Release
        End If
      End If
      Return MyBase.RespondToMouseUp(sender, e)
    End Function
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Me.Owner.DisplaySettingsWindow()
      Return GH_ObjectResponse.Handled
    End Function

    Public Overrides Sub SetupTooltip(ByVal point As System.Drawing.PointF, ByVal e As Grasshopper.GUI.GH_TooltipDisplayEventArgs)
      MyBase.SetupTooltip(point, e)

      If (GH_GraphicsUtil.IsPointInEllipse(Me.DialGrip(Me.DialBounds), point)) Then
        e.Text += " (click here to rotate dial)"
      ElseIf (GH_GraphicsUtil.IsPointInEllipse(Me.BaseBounds, point)) Then
        e.Text += " (click here to move dial)"
      End If
    End Sub
#End Region

#Region "Rendering"
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case (channel)
        Case GH_CanvasChannel.Objects
          ' Only the Objects channel is drawn, and nothing when the bounds, grown by a 10-unit
          ' margin, are out of view.
          If (Not canvas.Viewport.IsVisible(Me.Bounds, 10)) Then Exit Sub
          GH_CapsuleRenderEngine.RenderOutputGrip(graphics, canvas.Viewport.Zoom, Me.OutputGrip, True)
          Me.DrawBase(graphics, canvas.Viewport.Zoom, Me.BaseBounds)
          Me.DrawDial(graphics, canvas.Viewport.Zoom, Me.DialBounds)
          Me.DrawGrip(graphics, canvas.Viewport.Zoom, Me.DialBounds)
          Me.DrawValue(graphics, canvas.Viewport.Zoom, Me.DialBounds)
      End Select
    End Sub

    Private Sub DrawBase(ByVal graphics As Graphics, ByVal zoom As Single, ByVal box As Rectangle)
      Dim col_edge As Color = TernaryIf(Of Color)(Me.Selected, GH_Skin.palette_normal_selected.Edge, GH_Skin.palette_normal_standard.Edge)
      Dim col_fill As Color = TernaryIf(Of Color)(Me.Selected, GH_Skin.palette_normal_selected.Fill, GH_Skin.palette_normal_standard.Fill)
      Dim col_fillb As Color = GH_GraphicsUtil.ScaleColour(col_fill, 0.8)

      Dim brush_fill As New LinearGradientBrush(box, col_fill, col_fillb, LinearGradientMode.Vertical)
      brush_fill.WrapMode = WrapMode.TileFlipXY
      graphics.FillEllipse(brush_fill, box)
      brush_fill.Dispose()

      ' Overlay alphas scale with ZoomFadeMedium (0 to 255): at 255 the halo gets 30, the ticks 70
      ' and the highlight 180; each layer is skipped once its alpha drops to its threshold.
      Dim alpha_selection As Integer = CInt(30 * GH_Canvas.ZoomFadeMedium / 255)
      If (alpha_selection > 1) Then
        Dim pen_selection As New Pen(Color.FromArgb(alpha_selection, col_edge), 3.0F)
        graphics.DrawEllipse(pen_selection, box)
        pen_selection.Dispose()
      End If

      Dim alpha_aims As Integer = CInt(70 * GH_Canvas.ZoomFadeMedium / 255)
      If (alpha_aims > 5) Then
        Dim pen_aim As New Pen(Color.FromArgb(alpha_aims, col_edge))
        Dim x As Double = (box.Left + 0.5 * box.Width)
        Dim y As Double = (box.Top + 0.5 * box.Height)
        Dim r As Double = box.Width * 0.5
        Dim t As Double
        ' 72 ticks, one every 5 degrees, measured clockwise from the top because x uses sin and y
        ' uses minus cos; every 30 degrees the tick runs 6 pixels inward, otherwise 4.
        For i As Integer = 0 To 359 Step 5
          t = 2 * Math.PI * i / 360
          Dim a1 As Single = CType(x + r * Math.Sin(t), Single)
          Dim b1 As Single = CType(y - r * Math.Cos(t), Single)
          If (i Mod 30 = 0) Then
            Dim a2 As Single = CType(x + (r - 6.0) * Math.Sin(t), Single)
            Dim b2 As Single = CType(y - (r - 6.0) * Math.Cos(t), Single)
            graphics.DrawLine(pen_aim, a1, b1, a2, b2)
          Else
            Dim a2 As Single = CType(x + (r - 4.0) * Math.Sin(t), Single)
            Dim b2 As Single = CType(y - (r - 4.0) * Math.Cos(t), Single)
            graphics.DrawLine(pen_aim, a1, b1, a2, b2)
          End If
        Next
        pen_aim.Dispose()
      End If

      Dim alpha_high As Integer = CInt(180 * GH_Canvas.ZoomFadeMedium / 255)
      If (alpha_high > 5) Then
        Dim box_high As Rectangle = box : box_high.Inflate(-1, -1)
        Dim brush_highlight As New LinearGradientBrush(box, Color.FromArgb(alpha_high, Color.White), Color.FromArgb(0, Color.White), LinearGradientMode.Vertical)
        brush_highlight.WrapMode = WrapMode.TileFlipXY
        Dim pen_highlight As New Pen(brush_highlight, 2.0F)
        graphics.DrawEllipse(pen_highlight, box_high)
        brush_highlight.Dispose()
        pen_highlight.Dispose()
      End If

      Dim pen_edge As New Pen(col_edge)
      graphics.DrawEllipse(pen_edge, box)
      pen_edge.Dispose()
    End Sub
    Private Sub DrawDial(ByVal graphics As Graphics, ByVal zoom As Single, ByVal box As Rectangle)
      Dim col_edge As Color = TernaryIf(Of Color)(Me.Selected, GH_Skin.palette_hidden_selected.Edge, GH_Skin.palette_hidden_standard.Edge)
      Dim col_fill As Color = TernaryIf(Of Color)(Me.Selected, GH_Skin.palette_hidden_selected.Fill, GH_Skin.palette_hidden_standard.Fill)
      Dim col_fillb As Color = GH_GraphicsUtil.ScaleColour(col_fill, 0.8)

      ' The outline comes back already rotated to the owner's Angle, so fill, halo, shadow and
      ' edge all follow it.
      Dim path As Drawing2D.GraphicsPath = Me.DialPath(box)
      Dim brush_fill As New LinearGradientBrush(box, col_fill, col_fillb, LinearGradientMode.Vertical)
      brush_fill.WrapMode = WrapMode.TileFlipXY
      graphics.FillPath(brush_fill, path)
      brush_fill.Dispose()

      Dim alpha_highlight As Integer = GH_GraphicsUtil.BlendInteger(0.8, 1.0, 0, 30, zoom)
      If (alpha_highlight > 5) Then
        Dim x_pen As New Pen(Color.FromArgb(alpha_highlight, col_edge), 3.0F)
        x_pen.LineJoin = LineJoin.Round
        graphics.DrawPath(x_pen, path)
        x_pen.Dispose()
      End If

      Dim alpha_shadow As Integer = CInt(135 * GH_Canvas.ZoomFadeMedium / 255)
      If (alpha_shadow > 1) Then
        Dim brush_shadow As New LinearGradientBrush(box, Color.FromArgb(alpha_shadow, Color.White), Color.FromArgb(0, Color.White), LinearGradientMode.Vertical)
        brush_shadow.WrapMode = WrapMode.TileFlipXY
        ' CompoundArray {0.6, 1.0} paints a single band from 60 to 100 percent across the 4-pixel
        ' width, about 1.6 pixels offset to one side of the path.
        Dim pen_shadow As New Pen(brush_shadow, 4.0F) : pen_shadow.CompoundArray = New Single() {0.6F, 1.0F}
        pen_shadow.LineJoin = LineJoin.Round
        graphics.DrawPath(pen_shadow, path)
        brush_shadow.Dispose() : pen_shadow.Dispose()
      End If

      Dim pen_edge As New Pen(col_edge)
      graphics.DrawPath(pen_edge, path)
      pen_edge.Dispose()
      path.Dispose()
    End Sub
    Private Sub DrawGrip(ByVal graphics As Graphics, ByVal zoom As Single, ByVal box As Rectangle)
      ' Nothing is drawn at zero fade; otherwise the fill, fill-end and edge alphas scale down
      ' from 100, 50 and 200 at full fade.
      Dim intg As Integer = GH_Canvas.ZoomFadeMedium : If (intg = 0) Then Exit Sub
      Dim alpha_fill As Integer = CInt(100 * intg / 255)
      Dim alpha_fillb As Integer = CInt(50 * intg / 255)
      Dim alpha_edge As Integer = CInt(200 * intg / 255)

      Dim bounds As RectangleF = Me.DialGrip(box)
      Dim brush_fill As New LinearGradientBrush(bounds, Color.FromArgb(alpha_fill, Color.Black), Color.FromArgb(alpha_fillb, Color.White), LinearGradientMode.Vertical)
      brush_fill.WrapMode = WrapMode.TileFlipXY
      graphics.FillEllipse(brush_fill, bounds)
      brush_fill.Dispose()

      Dim brush_edge As New LinearGradientBrush(bounds, Color.FromArgb(alpha_edge, Color.Black), Color.FromArgb(0, Color.White), LinearGradientMode.Vertical)
      brush_edge.WrapMode = WrapMode.TileFlipXY
      Dim pen_edge As New Pen(brush_edge)
      graphics.DrawEllipse(pen_edge, bounds)
      brush_edge.Dispose()
      pen_edge.Dispose()
    End Sub
    Private Sub DrawValue(ByVal graphics As Graphics, ByVal zoom As Single, ByVal box As Rectangle)
      If (zoom < 0.5) Then Exit Sub
      Dim intg As Integer = GH_Canvas.ZoomFadeLow : If (intg = 0) Then Exit Sub
      box.Inflate(-5, -5)

      ' Shrinks the box vertically to about 12 pixels around its middle: a 30-pixel height after
      ' the 5-pixel inset gives shift 9 and a height of 12.
      Dim shift As Integer = ((box.Height \ 2) - 6)
      box.Inflate(0, -shift)
      Dim nick As Rectangle = Rectangle.Empty
      ' A nickname is shown only when it is non-empty and differs from "Knob" ignoring case; its
      ' box then moves half a height up and the value box half a height down.
      If (Me.Owner.NickName.Length > 0) Then
        If (Not Me.Owner.NickName.Equals("Knob", StringComparison.OrdinalIgnoreCase)) Then
          nick = box : nick.Y -= box.Height \ 2
          box.Y += box.Height \ 2
        End If
      End If

      Dim str_f As String = "{0:0}"
      ' One zero per decimal: Decimals 2 gives "{0:0.00}", so 3.14159 shows as 3.14, while zero
      ' decimals give a whole number.
      If (Me.Owner.Decimals > 0) Then str_f = "{0:0." & New String("0"c, Me.Owner.Decimals) & "}"
      Dim str_v As String = String.Format(str_f, Me.Owner.Value)
      Try
        ' The formatted number is placed into DisplayFormat as its {0}, so "{0} mm" shows "0.25
        ' mm"; a malformed format adds an error message and the plain number is drawn instead.
        Dim str_mod As String = String.Format(Me.Owner.DisplayFormat, str_v)
        str_v = str_mod
      Catch ex As Exception
        Me.Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Format error: " & ex.Message)
      End Try

      If (zoom = 1.0F) Then graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText Else graphics.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
      Dim brush_text As New SolidBrush(Color.FromArgb(intg, Color.White))
      If (nick.Height > 0) Then graphics.DrawString(Me.Owner.NickName, GH_FontServer.StandardBold, brush_text, nick, GH_TextRenderingConstants.CenterCenter)
      graphics.DrawString(str_v, GH_FontServer.StandardBold, brush_text, box, GH_TextRenderingConstants.CenterCenter)
      brush_text.Dispose()
    End Sub

    Private Function DialPath(ByVal box As Rectangle) As Drawing2D.GraphicsPath
      Dim path As New GraphicsPath()
      ' GDI+ arc angles run clockwise from the positive x axis, so 270 is straight up; the arc
      ' starts 6 degrees past the top and sweeps 348 degrees, and the line to a point 6 pixels
      ' above the box plus the closing segment form the notch.
      Dim pt_notch As New PointF(box.Left + box.Width * 0.5F, box.Top - 6.0F)
      Dim d_padding As Single = 6.0F
      path.AddArc(box, 270.0F + d_padding, 360.0F - 2.0F * d_padding)
      path.AddLine(path.GetLastPoint, pt_notch)
      path.CloseFigure()

      Dim angle As Double = Me.Owner.Angle()
      angle = RhinoMath.ToDegrees(angle)
      Dim mxr As New Matrix()
      ' Rotation about the knob centre by Angle in degrees turns clockwise on screen, so Value
      ' 0.25 with Range 1 moves the notch from the top to the right.
      mxr.RotateAt(CSng(angle), Me.Center)
      path.Transform(mxr)
      Return path
    End Function
    Private Function DialGrip(ByVal box As Rectangle) As RectangleF
      Dim padding As Single = 6.0F
      ' The grip centre starts 12 pixels below the top of the dial box on its vertical centreline
      ' and is rotated with the dial, keeping it in line with the notch; the result is a 12-pixel
      ' square around it.
      Dim loc As New PointF(box.Left + box.Width * 0.5F, box.Top + 2.0F * padding)
      Dim pts As PointF() = {loc}

      Dim angle As Double = Me.Owner.Angle()
      angle = RhinoMath.ToDegrees(angle)
      Dim mxr As New Matrix()
      mxr.RotateAt(CSng(angle), Me.Center)
      mxr.TransformPoints(pts)

      Dim x As Single = pts(0).X
      Dim y As Single = pts(0).Y
      Return New RectangleF(x - padding, y - padding, 2 * padding, 2 * padding)
    End Function
#End Region

#Region "Private        "
    Private m_tuneData As TuningData = Nothing
    ''' <summary>
    ''' Holds one drag: the value at press time plus each tracked point and its angle, both lists
    ''' growing together in GrowTrack.
    ''' </summary>
    Private Class TuningData
      Public Sub New()
        Me.Track = New List(Of PointF)
        Me.Angles = New List(Of Double)
      End Sub

      Public Sub GrowTrack(ByVal point As PointF, ByVal center As PointF)
        ' A point exactly at the centre has no direction, so it is not recorded.
        If (point = center) Then Exit Sub
        Dim angle As Double = Math.Atan2(point.Y - center.Y, point.X - center.X)
        ' Atan2 returns -π..π; adding 2π maps it into [0, 2π), with angles growing clockwise on
        ' screen because canvas y increases downward.
        If (angle < 0) Then angle += 2 * Math.PI
        Me.Track.Add(point)
        Me.Angles.Add(angle)
      End Sub
      Public Function TotalTurns() As Double
        Dim total As Double = 0.0
        ' Each step is unwrapped across the 0/2π seam by taking whichever of the raw difference,
        ' +2π or -2π has the smallest magnitude, ties going to the raw one; 6.2 then 0.1 gives
        ' -6.1, about 0.18 and about -12.38, so about +0.18 is added. The sum divided by 2π is the
        ' signed turn count.
        For i As Integer = 1 To Me.Angles.Count - 1
          Dim t0 As Double = Me.Angles(i - 1)
          Dim t1 As Double = Me.Angles(i)
          Dim q_a As Double = t1 - t0
          Dim q_b As Double = t1 - (t0 - 2 * Math.PI)
          Dim q_c As Double = t1 - (t0 + 2 * Math.PI)

          If (Math.Abs(q_a) <= Math.Abs(q_b) AndAlso Math.Abs(q_a) <= Math.Abs(q_c)) Then
            total += q_a
          ElseIf (Math.Abs(q_b) <= Math.Abs(q_a) AndAlso Math.Abs(q_b) <= Math.Abs(q_c)) Then
            total += q_b
          Else
            total += q_c
          End If
        Next
        Return total / (2 * Math.PI)
      End Function

      Public ReadOnly Track As List(Of PointF)
      Public ReadOnly Angles As List(Of Double)
      Public InitialValue As Decimal
    End Class
#End Region
  End Class
End Namespace
