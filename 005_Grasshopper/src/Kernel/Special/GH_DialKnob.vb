' Defines a circular dial knob on the Grasshopper canvas and the number parameter it controls.
' Dragging the small grip around the dial turns the drag into a number of turns, and each full
' turn adds one Range to the value. GH_DialKnob holds the value and its settings, and outputs the
' value as a single number. GH_DialKnobAttributes draws the knob, converts mouse drags into value
' changes and calls RepairValue to round and clamp the result. The dial's pointer and grip are
' drawn at an angle taken from Value modulo Range, so the picture always follows the current
' value.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports System.Collections.Generic
Imports GH_IO.Serialization

Namespace Grasshopper.Kernel.Special

  Partial Public Class GH_DialKnobAttributes
    Inherits GH_Attributes(Of GH_DialKnob)

    ''' <summary>Side of the square the knob fills, in canvas units.</summary>
    Public Const KnobSize As Integer = 60

#Region " UI Properties "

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


#End Region

#Region " Class Constructors "

    Public Sub New(ByVal owner As GH_DialKnob)
      MyBase.New(owner)
      Me.Bounds = New System.Drawing.Rectangle(0, 0, GH_DialKnobAttributes.KnobSize, GH_DialKnobAttributes.KnobSize)
    End Sub

#End Region

#Region " Basic Interface "

    Protected Overrides Sub Layout()
      ' The knob is a fixed KnobSize square anchored at its Pivot, so moving the object only
      ' shifts it and never resizes it.
      Dim bx As RectangleF = New RectangleF(Me.Pivot, New SizeF(GH_DialKnobAttributes.KnobSize, GH_DialKnobAttributes.KnobSize))
      Me.Bounds = GH_Convert.ToRectangle(bx)
    End Sub

    Private ReadOnly Property Center() As PointF
      Get
        Dim cx As Single = Bounds.Left + 0.5F * Bounds.Width
        Dim cy As Single = Bounds.Top + 0.5F * Bounds.Height
        Return New PointF(cx, cy)
      End Get
    End Property
    Private ReadOnly Property Radius() As Single
      Get
        Return Bounds.Width * 0.5F
      End Get
    End Property
    Private ReadOnly Property BaseBounds() As Rectangle
      Get
        Return GH_Convert.ToRectangle(Bounds)
      End Get
    End Property
    Private ReadOnly Property DialBounds() As Rectangle
      Get
        Dim dialbox As Rectangle = BaseBounds
        ' Shrinks the 60-unit base by 12 on every side, leaving a 36-unit dial plate with the same
        ' center as the base.
        dialbox.Inflate(-12, -12)
        Return dialbox
      End Get
    End Property

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      ' Only points inside the circle count, so the corners of the square bounds do not select the
      ' knob.
      Return GH_GraphicsUtil.IsPointInEllipse(Bounds, point)
    End Function
    Public Overrides Function IsPickRegion(box As RectangleF, ByVal method As GH_PickBox) As Boolean
      Select Case method
        Case GH_PickBox.Window
          ' Window selection needs the whole bounding square inside the box.
          Return box.Contains(Bounds)
        Case GH_PickBox.Crossing
          ' Crossing selection is a circle-to-rectangle test: the point of the box closest to the
          ' knob center must lie within one radius of it.
          Dim dist As Double = GH_GraphicsUtil.Distance(GH_GraphicsUtil.BoxClosestPoint(Center, box), Center)
          Return dist <= Radius
      End Select
      ' Any other pick method never selects the knob.
      Return False
    End Function

#End Region

#Region " State Management "

    ''' <summary>
    ''' Drag state for one turn of the dial. It is set only when a left press lands on the grip, and
    ''' cleared on release, on a non-left move, or on the next press.
    ''' </summary>
    Private m_tuneData As TuningData = Nothing

#End Region

#Region " Mouse Events "

    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

      ' Clears any drag left over from an earlier press, so each press starts a new drag.
      m_tuneData = Nothing

      If (e.Button = System.Windows.Forms.MouseButtons.Left) Then
        Dim dialbox As RectangleF = DialGrip(DialBounds)
        ' The grab box is the grip enlarged by 5 units on each side, forming a ring around the
        ' grip.
        Dim grabbox As RectangleF = dialbox : grabbox.Inflate(5, 5)

        If GH_GraphicsUtil.IsPointInEllipse(dialbox, e.CanvasLocation) Then
          m_tuneData = New TuningData()
          ' Keeps the value at the moment of the press, because each move recomputes the value
          ' from this starting point.
          m_tuneData.InitialValue = Owner.Value
          m_tuneData.GrowTrack(e.CanvasLocation, Center)
          ' Capture keeps sending moves to this knob while the button is held.
          Return GH_ObjectResponse.Capture
        End If
        If GH_GraphicsUtil.IsPointInEllipse(grabbox, e.CanvasLocation) Then
          ' A press in the ring just outside the grip is consumed without starting a drag, so it
          ' neither turns the dial nor reaches the base handling.
          Return GH_ObjectResponse.Handled
        End If
      End If

      Return MyBase.RespondToMouseDown(sender, e)
    End Function
    Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

      If (e.Button = System.Windows.Forms.MouseButtons.Left) Then

        If (m_tuneData IsNot Nothing) Then
          ' A track of one point means this is the first move after the press, so exactly one undo
          ' record is written for the whole drag.
          If (m_tuneData.Track.Count = 1) Then
            Owner.RecordUndoEvent("Dial Change")
          End If

          m_tuneData.GrowTrack(e.CanvasLocation, Center)
          Dim totaldial As Double = m_tuneData.TotalTurns()
          Dim oldvalue As Decimal = Owner.Value
          ' The new value is the starting value plus turns times Range, worked out fresh on every
          ' move. With Range 1 and start 0.25, a quarter clockwise turn gives 0.5. Because the
          ' value is rebuilt each time, rounding from earlier moves does not add up.
          Owner.Value = Convert.ToDecimal(Convert.ToDouble(m_tuneData.InitialValue) + (totaldial * Convert.ToDouble(Owner.Range)))
          ' Rounding and clamping run before the change test below, so a move that rounds back to
          ' the old value does not expire the solution.
          Owner.RepairValue()
          If oldvalue <> Owner.Value Then
            Owner.ExpireSolution(True)
          End If
          Return GH_ObjectResponse.Handled
        End If

      Else

        ' A move without the left button means the drag ended somewhere else, so the drag state is
        ' dropped.
        m_tuneData = Nothing

      End If

      Return MyBase.RespondToMouseMove(sender, e)
    End Function
    Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

      If (e.Button = System.Windows.Forms.MouseButtons.Left) Then
        If (m_tuneData IsNot Nothing) Then
          m_tuneData = Nothing
          sender.Invalidate()
          ' Release ends the capture that was started in RespondToMouseDown.
          Return GH_ObjectResponse.Release
        End If
      End If

      Return MyBase.RespondToMouseUp(sender, e)
    End Function
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      MyBase.Owner.DisplaySettingsWindow()
      Return GH_ObjectResponse.Handled
    End Function

    Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)
      MyBase.SetupTooltip(point, e)
      ' The grip is tested first, so its hint wins where the grip sits over the base.
      If GH_GraphicsUtil.IsPointInEllipse(DialGrip(DialBounds), point) Then
        e.Text &= " (click here to rotate dial)"
        Return
      End If
      If GH_GraphicsUtil.IsPointInEllipse(BaseBounds, point) Then
        e.Text &= " (click here to move dial)"
      End If
    End Sub

    ''' <summary>
    ''' Records the mouse path of one drag as points and their angles about the knob center.
    ''' </summary>
    Private Class TuningData
      Public Sub New()
        Me.Track = New List(Of PointF)()
        Me.Angles = New List(Of Double)()
      End Sub

      Public Sub GrowTrack(ByVal point As PointF, ByVal center As PointF)
        ' A point exactly on the center has no angle, so it is skipped and not added to Track or
        ' Angles.
        If (point = center) Then
          Return
        End If
        ' With screen y pointing down, a growing Atan2 angle means a clockwise turn on screen.
        ' Negative results are shifted into the range 0 to 2π.
        Dim num As Double = Math.Atan2(CDbl((point.Y - center.Y)), CDbl((point.X - center.X)))
        If (num < 0) Then
          num += (2.0 * Math.PI)
        End If
        Me.Track.Add(point)
        Me.Angles.Add(num)
      End Sub

      ''' <summary>
      ''' Adds up the signed angle between each pair of neighbouring samples and returns the sum in
      ''' whole turns. With fewer than two angles the result is 0.
      ''' </summary>
      Public Function TotalTurns() As Double
        Dim total As Double = 0
        Dim i As Integer = 1
        Do While (i <= Me.Angles.Count - 1)
          Dim angle0 As Double = Me.Angles(i - 1)
          Dim angle1 As Double = Me.Angles(i)
          Dim diff As Double = angle1 - angle0
          ' Of the raw difference and the difference shifted by ±2π, the one with the smallest
          ' magnitude is used, which removes the jump where the angle wraps. For example, angle0 =
          ' 6.2 and angle1 = 0.1 give diff -6.1, diffPlus ≈ 0.183 and diffMinus ≈ -12.38. The step
          ' counts as +0.183, a small clockwise move.
          Dim diffPlus As Double = angle1 - (angle0 - (2.0 * Math.PI))
          Dim diffMinus As Double = angle1 - (angle0 + (2.0 * Math.PI))
          If ((Math.Abs(diff) <= Math.Abs(diffPlus)) AndAlso (Math.Abs(diff) <= Math.Abs(diffMinus))) Then
            total += diff
          ElseIf ((Math.Abs(diffPlus) <= Math.Abs(diff)) AndAlso (Math.Abs(diffPlus) <= Math.Abs(diffMinus))) Then
            total += diffPlus
          Else
            total += diffMinus
          End If
          i += 1
        Loop
        Return (total / (2.0 * Math.PI))
      End Function


      Public Property Track() As List(Of PointF)
      Public Property Angles() As List(Of Double)
      Public Property InitialValue() As Decimal
    End Class

#End Region

#Region " Rendering "

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Objects

          ' Drawing is skipped when the bounds, grown by a 10-unit margin, are outside the
          ' viewport.
          If canvas.Viewport.IsVisible(Bounds, 10) Then
            ' Parts are painted in order: output grip, base, dial plate, grip, then text, each one
            ' drawn over the previous.
            Call GH_CapsuleRenderEngine.RenderOutputGrip(graphics, canvas.Viewport.Zoom, Me.OutputGrip, True)
            Call DrawBase(graphics, canvas.Viewport.Zoom, Me.BaseBounds)
            Call DrawDial(graphics, canvas.Viewport.Zoom, Me.DialBounds)
            Call DrawGrip(graphics, canvas.Viewport.Zoom, Me.DialBounds)
            Call DrawValue(graphics, canvas.Viewport.Zoom, Me.DialBounds)
          End If

      End Select
    End Sub

    Private Sub DrawBase(ByVal graphics As Graphics, ByVal zoom As Single, ByVal box As Rectangle)
      Dim edgeCol As Color = If(Selected, GH_Skin.palette_normal_selected.Edge, GH_Skin.palette_normal_standard.Edge)
      Dim baseCol0 As Color = If(Selected, GH_Skin.palette_normal_selected.Fill, GH_Skin.palette_normal_standard.Fill)
      ' The lower gradient colour is the fill darkened to 80 percent, which gives the base a
      ' vertical shading.
      Dim baseCol1 As Color = GH_GraphicsUtil.ScaleColour(baseCol0, 0.8)

      ' Render base.
      Dim linearBrush As LinearGradientBrush = New LinearGradientBrush(box, baseCol0, baseCol1, LinearGradientMode.Vertical)
      linearBrush.WrapMode = WrapMode.TileFlipXY
      graphics.FillEllipse(linearBrush, box)
      linearBrush.Dispose()

      ' Draw outer halo.
      Dim halo As Integer = Convert.ToInt32(30 * GH_Canvas.ZoomFadeMedium / 255)
      If (halo > 1) Then
        Dim linearPen As Pen = New Pen(Color.FromArgb(halo, edgeCol), 3)
        graphics.DrawEllipse(linearPen, box)
        linearPen.Dispose()
      End If

      ' Draw scale markers.
      Dim marks As Integer = Convert.ToInt32(70 * GH_Canvas.ZoomFadeMedium / 255)
      If (marks > 5) Then
        Dim markPen As Pen = New Pen(Color.FromArgb(marks, edgeCol))
        Dim cx As Double = box.Left + 0.5 * box.Width
        Dim cy As Double = box.Top + 0.5 * box.Height
        Dim r As Double = box.Width * 0.5
        Dim ap As Integer
        ' Draws 72 ticks, one every 5 degrees, measured clockwise from the top because x uses sine
        ' and y subtracts cosine. Every 30 degrees (12 ticks) the tick is 6 units long, and the
        ' others are 4.
        For ap = 0 To 359 Step 5
          Dim a As Double = Math.PI * 2 * ap / 360.0
          Dim sn As Single = Convert.ToSingle(cx + r * Math.Sin(a))
          Dim cs As Single = Convert.ToSingle(cy - r * Math.Cos(a))
          If ap Mod 30 = 0 Then
            Dim sn10 As Single = Convert.ToSingle(cx + (r - 6) * Math.Sin(a))
            Dim cs10 As Single = Convert.ToSingle(cy - (r - 6) * Math.Cos(a))
            graphics.DrawLine(markPen, sn, cs, sn10, cs10)
          Else
            Dim sn4 As Single = Convert.ToSingle(cx + (r - 4) * Math.Sin(a))
            Dim cs4 As Single = Convert.ToSingle(cy - (r - 4) * Math.Cos(a))
            graphics.DrawLine(markPen, sn, cs, sn4, cs4)
          End If
        Next
        markPen.Dispose()
      End If

      ' Draw white edge 
      Dim whiteEdge As Integer = Convert.ToInt32(180 * GH_Canvas.ZoomFadeMedium / 255)
      If (whiteEdge > 5) Then
        ' The white edge is drawn 1 unit inside the base, with a gradient that fades from the top
        ' down to fully transparent.
        Dim grad_box As Rectangle = box : grad_box.Inflate(-1, -1)
        Dim edge_grad As LinearGradientBrush = New LinearGradientBrush(box, Color.FromArgb(whiteEdge, Color.White), Color.FromArgb(0, Color.White), LinearGradientMode.Vertical)
        edge_grad.WrapMode = WrapMode.TileFlipXY
        Dim edge_pen As Pen = New Pen(edge_grad, 2)
        graphics.DrawEllipse(edge_pen, grad_box)
        edge_grad.Dispose()
        edge_pen.Dispose()
      End If

      ' Draw outline.
      Dim outline As Pen = New Pen(edgeCol)
      graphics.DrawEllipse(outline, box)
      outline.Dispose()
    End Sub
    Private Sub DrawDial(ByVal graphics As Graphics, ByVal zoom As Single, ByVal box As Rectangle)
      Dim edgeCol As Color = If(Selected, GH_Skin.palette_hidden_selected.Edge, GH_Skin.palette_hidden_standard.Edge)
      Dim plateCol0 As Color = If(Selected, GH_Skin.palette_hidden_selected.Fill, GH_Skin.palette_hidden_standard.Fill)
      Dim plateCol1 As Color = GH_GraphicsUtil.ScaleColour(plateCol0, 0.8)

      ' Construct graphics path.
      Dim path As GraphicsPath = DialPath(box)
      ' Render Base.
      Dim baseBrush As LinearGradientBrush = New LinearGradientBrush(box, plateCol0, plateCol1, LinearGradientMode.Vertical)
      baseBrush.WrapMode = WrapMode.TileFlipXY
      graphics.FillPath(baseBrush, path)
      baseBrush.Dispose()

      ' Draw outer halo.
      Dim halo As Integer = GH_GraphicsUtil.BlendInteger(0.8, 1, 0, 30, zoom)
      If (halo > 5) Then
        Dim linearPen As Pen = New Pen(Color.FromArgb(halo, edgeCol), 3)
        linearPen.LineJoin = LineJoin.Round
        graphics.DrawPath(linearPen, path)
        linearPen.Dispose()
      End If

      ' Draw white apex halo.
      Dim apex As Integer = Convert.ToInt32(135 * GH_Canvas.ZoomFadeMedium / 255)
      If (apex > 1) Then
        Dim white_grad As LinearGradientBrush = New LinearGradientBrush(box, Color.FromArgb(apex, Color.White), Color.FromArgb(0, Color.White), LinearGradientMode.Vertical)
        white_grad.WrapMode = WrapMode.TileFlipXY
        Dim white_pen As Pen = New Pen(white_grad, 4)
        ' Only the band from 60 to 100 percent of the pen's 4-unit width is painted, giving a thin
        ' 1.6-unit highlight stripe.
        white_pen.CompoundArray = New Single() {0.6F, 1.0F}
        white_pen.LineJoin = LineJoin.Round
        graphics.DrawPath(white_pen, path)
        white_grad.Dispose()
        white_pen.Dispose()
      End If

      ' Draw outline.
      Dim outline As Pen = New Pen(edgeCol)
      graphics.DrawPath(outline, path)
      outline.Dispose()
      ' DialPath creates a new path on every call, so this method disposes it after use.
      path.Dispose()
    End Sub
    Private Sub DrawGrip(ByVal graphics As Graphics, ByVal zoom As Single, ByVal box As Rectangle)
      Dim fade As Integer = GH_Canvas.ZoomFadeMedium
      ' A fade of zero would make every alpha below zero, so nothing is drawn.
      If (fade = 0) Then Return

      Dim alpha0 As Integer = Convert.ToInt32(100 * fade / 255)
      Dim alpha1 As Integer = Convert.ToInt32(50 * fade / 255)
      Dim alpha2 As Integer = Convert.ToInt32(200 * fade / 255)

      Dim gripbox As RectangleF = DialGrip(box)
      Dim lineargr As LinearGradientBrush = New LinearGradientBrush(gripbox, Color.FromArgb(alpha0, Color.Black), Color.FromArgb(alpha1, Color.White), LinearGradientMode.Vertical)
      lineargr.WrapMode = WrapMode.TileFlipXY
      graphics.FillEllipse(lineargr, gripbox)
      lineargr.Dispose()

      Dim lineargf As LinearGradientBrush = New LinearGradientBrush(gripbox, Color.FromArgb(alpha2, Color.Black), Color.FromArgb(0, Color.White), LinearGradientMode.Vertical)
      lineargf.WrapMode = WrapMode.TileFlipXY
      Dim linearpn As Pen = New Pen(lineargf)
      graphics.DrawEllipse(linearpn, gripbox)
      lineargf.Dispose()
      linearpn.Dispose()
    End Sub
    Private Sub DrawValue(ByVal graphics As Graphics, ByVal zoom As Single, ByVal box As Rectangle)

      ' Text is hidden below half zoom, or when the low zoom fade reaches zero.
      If (zoom < 0.5) Then Return

      Dim textFade As Integer = GH_Canvas.ZoomFadeLow
      If (textFade = 0) Then Return

      Call box.Inflate(-5, -5)

      Dim inset As Integer = (box.Height \ 2) - 6
      ' Reduces the box to a 12-unit strip through the middle. With the default sizes, the 36-unit
      ' dial becomes 26 after the 5-unit inset, and the inset here is 13 - 6 = 7, leaving a height
      ' of 26 - 14 = 12.
      Call box.Inflate(0, -inset)

      Dim topBadge As Rectangle = Rectangle.Empty
      ' A nickname that is not empty and differs from "Knob", ignoring case, gets its own row. The
      ' strip is split, with the name moved up by 6 and the value moved down by 6.
      If (Owner.NickName.Length > 0) AndAlso (Not Owner.NickName.Equals("Knob", StringComparison.OrdinalIgnoreCase)) Then
        topBadge = box
        topBadge.Y -= box.Height \ 2
        box.Y += box.Height \ 2
      End If

      Dim format As String = "{0:0}"
      If (Owner.Decimals > 0) Then
        ' Decimals sets the fixed number of places. For example, 2 gives "{0:0.00}", so a value of
        ' 0.25 shows as 0.25 and 3 shows as 3.00.
        format = "{0:0." & New String("0"c, Owner.Decimals) & "}"
      End If

      Dim text As String = String.Format(format, Owner.Value)
      Try
        ' DisplayFormat receives the already-formatted number as a string. If it throws, the plain
        ' number is shown and an error message is added to the owner.
        text = String.Format(Owner.DisplayFormat, text)
      Catch ex As Exception
        Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Format error: " & ex.Message)
      End Try

      ' Crisp text is used only at exactly 100 percent zoom, and smooth text at every other zoom.
      If (zoom = 1.0F) Then
        graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      Else
        graphics.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
      End If

      Dim textBrush As SolidBrush = New SolidBrush(Color.FromArgb(textFade, Color.White))
      If (topBadge.Height > 0) Then
        graphics.DrawString(Owner.NickName, GH_FontServer.ConsoleAdjusted, textBrush, topBadge, GH_TextRenderingConstants.CenterCenter)
      End If
      graphics.DrawString(text, GH_FontServer.StandardAdjusted, textBrush, box, GH_TextRenderingConstants.CenterCenter)
      textBrush.Dispose()
    End Sub

#End Region

#Region " Render Helper "

    Private Function DialPath(ByVal box As Rectangle) As GraphicsPath
      Dim path As GraphicsPath = New GraphicsPath()

      Dim apex As PointF = New PointF(box.Left + (box.Width * 0.5F), box.Top - 6)
      Dim arcSize As Single = 6
      ' In GDI+ an angle of 270 degrees points to the top. The arc starts 6 degrees past the top
      ' and sweeps 348 degrees, which leaves a 12-degree gap at the top.
      path.AddArc(box, 270 + arcSize, 360 - (2 * arcSize))
      ' Joins the arc end to an apex 6 units above the plate, and closing the figure joins the
      ' apex back to the arc start. The result is a pointer notch at the top.
      path.AddLine(path.GetLastPoint, apex)
      path.CloseFigure()

      Dim angle As Double = Owner.Angle
      angle = Rhino.RhinoMath.ToDegrees(angle)

      Dim mx As Matrix = New Matrix()
      ' Rotates the plate about the knob center by Owner.Angle. GDI+ turns positive degrees
      ' clockwise on screen, which matches the direction used by TuningData.
      mx.RotateAt(Convert.ToSingle(angle), Me.Center)
      path.Transform(mx)
      mx.Dispose()

      Return path
    End Function
    Private Function DialGrip(ByVal box As Rectangle) As RectangleF
      Dim gripRadius As Single = 6

      ' With no rotation the grip center is 12 units below the top of the dial box. In the 36-unit
      ' dial that is 6 units above the knob center.
      Dim pt As PointF = New PointF(box.Left + (box.Width * 0.5F), box.Top + (2 * gripRadius))
      Dim pl As PointF() = {pt}

      Dim angle As Double = Owner.Angle
      angle = Rhino.RhinoMath.ToDegrees(angle)

      Dim mx As Matrix = New Matrix()
      mx.RotateAt(Convert.ToSingle(angle), Me.Center)
      mx.TransformPoints(pl)
      mx.Dispose()

      Dim cx As Single = pl(0).X
      Dim cy As Single = pl(0).Y

      ' The grip is a circle with radius 6 around the rotated point, so it follows the pointer as
      ' the value changes.
      Return New RectangleF(cx - gripRadius, cy - gripRadius, 2 * gripRadius, 2 * gripRadius)
    End Function

#End Region

  End Class

  Public Class GH_DialKnob
    Inherits GH_Param(Of GH_Number)
    Implements IGH_StateAwareObject


#Region " Class Constructors "

    Public Sub New()
      ' New knobs start at gDefaultValue, with range 1 and limits 0 to 10 from the field
      ' initializers.
      MyBase.New(New GH_InstanceDescription("Control Knob", "Knob", "A radial dial knob for settings numbers", "Params", "Input"))
      Me.Value = gDefaultValue
    End Sub

    Public Overrides Sub CreateAttributes()
      Me.m_attributes = New GH_DialKnobAttributes(Me)
    End Sub

#End Region

#Region " GH_Component Identification "

    Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
      Get
        Return My.Resources.Res_ObjectIcons.Obj_DialKnob_24x24
      End Get
    End Property
    Public Overrides ReadOnly Property Exposure() As GH_Exposure
      Get
        Return GH_Exposure.secondary
      End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid() As Guid
      Get
        Return New Guid("{BCAC2747-348B-4edd-AE1F-77A782CEBBDD}")
      End Get
    End Property

#End Region

#Region " Value Access "

    Protected Overrides Sub CollectVolatileData_Custom()
      m_data.Clear()
      ' Output is always one number on path {0}, converted from the Decimal value.
      m_data.Append(New GH_Number(Convert.ToDouble(Value)), New GH_Path(0))
    End Sub

#End Region

#Region " Public Properties "

    Public Property Minimum() As Decimal
      Get
        Return m_minimum
      End Get
      Set(ByVal value As Decimal)
        m_minimum = value
      End Set
    End Property
    Public Property Maximum() As Decimal
      Get
        Return m_maximum
      End Get
      Set(ByVal value As Decimal)
        m_maximum = value
      End Set
    End Property
    Public Property Value() As Decimal
      Get
        Return m_value
      End Get
      Set(ByVal value As Decimal)
        m_value = value
      End Set
    End Property
    Public Property Range() As Decimal
      Get
        Return m_range
      End Get
      Set(ByVal value As Decimal)
        m_range = value
      End Set
    End Property

    Public Property Decimals() As Integer
      Get
        Return m_decimals
      End Get
      Set(value As Integer)
        ' Keeps the number of places within 0 to 6. For example, 9 becomes 6 and -1 becomes 0.
        m_decimals = Math.Min(Math.Max(value, 0), 6)
      End Set
    End Property

    Public Property Limit() As Boolean
      Get
        Return m_limit
      End Get
      Set(ByVal value As Boolean)
        m_limit = value
      End Set
    End Property
    Public Property DisplayFormat() As String
      Get
        Return m_display
      End Get
      Set(ByVal value As String)
        If String.IsNullOrEmpty(value) Then
          ' An empty or null format falls back to "{0}", which shows the number as it is.
          value = "{0}"
        End If
        m_display = value
      End Set
    End Property

#End Region

#Region " Private Properties "

    Private m_minimum As Decimal = 0
    Private m_maximum As Decimal = 10
    Private m_range As Decimal = 1
    Private m_value As Decimal = gDefaultValue
    Private m_decimals As Integer = 2
    Private m_limit As Boolean = True
    Private m_display As String = "{0}"

    Private Const gDefaultValue As Decimal = 0.25D

    Public Function Angle() As Double
      ' A zero range gives an angle of 0, which avoids dividing by zero.
      If Convert.ToDouble(Me.Range) = 0 Then Return 0.0R
      Dim div As Double = Convert.ToDouble(Decimal.Divide(Me.Value, Me.Range))
      ' Only the fractional part of Value/Range is kept, so one Range is one full turn. For Value
      ' 0.25 and Range 1 this gives π/2, a quarter turn. For Value -0.25, Floor gives -1, so the
      ' fraction is 0.75.
      Dim fraction As Double = div - Math.Floor(div)
      Return fraction * 2 * Math.PI
    End Function
    Public Sub RepairValue()
      ' Rounds the value to Decimals places, using Decimal's default round-half-to-even rule.
      m_value = Math.Round(m_value, Decimals)
      If (Limit) Then
        ' Bounds equal to the Decimal extremes are treated as having no limit. A bound is rounded
        ' to Decimals places away from zero before clamping. For example, with 2 places a minimum
        ' of 0.125 becomes 0.13, so a value of 0.1 is raised to 0.13.
        If (m_minimum > Decimal.MinValue) Then
          m_value = Math.Max(m_value, Math.Round(m_minimum, Decimals, MidpointRounding.AwayFromZero))
        End If
        If (m_maximum < Decimal.MaxValue) Then
          m_value = Math.Min(m_value, Math.Round(m_maximum, Decimals, MidpointRounding.AwayFromZero))
        End If
      End If
    End Sub

#End Region

#Region " Custom UI "

    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      Dim item As ToolStripMenuItem = Menu_AppendItem(menu, "Edit…", AddressOf Menu_EditClicked)
      ' Shows the Edit item in bold.
      item.Font = GH_FontServer.NewFont(item.Font, FontStyle.Bold)
    End Sub

    Private Sub Menu_EditClicked(ByVal sender As Object, ByVal e As EventArgs)
      DisplaySettingsWindow()
    End Sub
    Public Sub DisplaySettingsWindow()
      Dim box As GH_ControlKnobOptionsForm = New GH_ControlKnobOptionsForm()

      box.KnobName = Me.NickName
      box.DisplayFormat = Me.DisplayFormat
      box.LimitValue = Me.Limit
      box.MinimumValue = Me.Minimum
      box.MaximumValue = Me.Maximum
      box.Range = Me.Range
      box.Value = Me.Value
      ' The form gets a copy of every setting, and the knob's own fields are not touched until the
      ' dialog is accepted.
      box.Decimals = Me.Decimals

      Call GH_WindowsFormUtil.CenterFormOnCursor(box, True)

      If (box.ShowDialog(Instances.DocumentEditor) = DialogResult.OK) Then
        ' Settings are applied only when the dialog returns OK and reports a change. The undo
        ' record is written before any field changes, so one undo restores all of them.
        If box.Modified Then
          Me.RecordUndoEvent("Knob Settings")
          Me.NickName = box.KnobName
          Me.DisplayFormat = box.DisplayFormat
          Me.Limit = box.LimitValue
          Me.Minimum = box.MinimumValue
          Me.Maximum = box.MaximumValue
          Me.Range = box.Range
          Me.Value = box.Value
          Me.Decimals = box.Decimals
          Me.ExpireSolution(True)
        End If
      End If
      box.Dispose()
    End Sub

#End Region

#Region " State Aware "

    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      ' Saves the full stored value, not the value rounded for display.
      Return m_value.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
    Public Sub LoadState(ByVal state As String) Implements IGH_StateAwareObject.LoadState

      Try
        ' A state string that does not parse leaves the current value unchanged, and the error is
        ' ignored. Parse here and ToString in SaveState both use the invariant culture.
        m_value = Decimal.Parse(state, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
        ' The restored value is rounded and clamped under the knob's current settings.
        RepairValue()
      Catch ex As Exception
      End Try

    End Sub

#End Region

#Region " IO "

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Settings are written to their own "DialData" chunk before the base parameter data.
      Dim chunk As GH_IO.Serialization.GH_IWriter = writer.CreateChunk("DialData")
      chunk.SetDecimal("Minimum", Me.Minimum)
      chunk.SetDecimal("Maximum", Me.Maximum)
      chunk.SetDecimal("Range", Me.Range)
      chunk.SetDecimal("Value", Me.Value)
      chunk.SetBoolean("Limit", Me.Limit)
      chunk.SetInt32("Decimals", Me.Decimals)
      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      ' Resets to defaults first, so that any key missing from the file keeps a default. Note that
      ' Value resets to 0 here, not to gDefaultValue.
      Me.Minimum = 0
      Me.Maximum = 10
      Me.Value = 0
      Me.Range = 1
      Me.Decimals = 2
      Me.Limit = True

      Dim chunk As GH_IO.Serialization.GH_IReader = reader.FindChunk("DialData")
      If chunk IsNot Nothing Then
        ' The TryGet calls write straight into the fields, so the Decimals setter's 0 to 6 clamp
        ' is not applied to the value read here.
        chunk.TryGetDecimal("Minimum", m_minimum)
        chunk.TryGetDecimal("Maximum", m_maximum)
        chunk.TryGetDecimal("Value", m_value)
        chunk.TryGetDecimal("Range", m_range)
        chunk.TryGetBoolean("Limit", m_limit)
        chunk.TryGetInt32("Decimals", m_decimals)
      End If
      ' The value that was read is rounded and clamped against the settings that were read with
      ' it.
      Me.RepairValue()

      Return MyBase.Read(reader)
    End Function

#End Region

  End Class

End Namespace
