' Provides a number input parameter that is drawn as a round knob and set by dragging a small grip
' around the dial. GH_DialKnob holds the value with its minimum, maximum, per-turn range, decimal
' count and display format, and outputs that value as one number on path {0}.
' GH_DialKnobAttributes draws the dial rotated by the owner's Angle and turns a drag into a value
' change. A mouse down on the grip starts a TuningData track, and each move sums the angle swept
' into turns and sets Value to the starting value plus turns times Range. RepairValue then rounds
' and clamps the result before the solution is expired. The settings dialog, saved state and file
' reading also set the value.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Rhino

Namespace Grasshopper.Kernel.Special

  Partial Public Class GH_DialKnobAttributes
    Inherits GH_Attributes(Of GH_DialKnob)

    ''' <summary>
    ''' Starts as a KnobSize square at the origin; Layout later moves it to the pivot.
    ''' </summary>
    Public Sub New(owner As GH_DialKnob)
      MyBase.New(owner)
      Me.Bounds = New Rectangle(0, 0, KnobSize, KnobSize)
    End Sub

    ''' <summary>
    ''' The knob only produces data, so it shows an output grip and no input grip.
    ''' </summary>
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

    Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Keeps the bounds a KnobSize square whose top-left corner is the pivot, so the knob never
    ''' resizes.
    ''' </summary>
    Protected Overrides Sub Layout()
      Me.Bounds = GH_Convert.ToRectangle(New RectangleF(Me.Pivot, New Size(KnobSize, KnobSize)))
    End Sub

    ''' <summary>
    ''' Center and Radius describe the circle inscribed in Bounds; the pick tests, the dial rotation
    ''' and the drag angles all use this center.
    ''' </summary>
    Private ReadOnly Property Center As PointF
      Get
        Return New PointF(Me.Bounds.Left + 0.5F * Me.Bounds.Width, Me.Bounds.Top + 0.5F * Me.Bounds.Height)
      End Get
    End Property
    Private ReadOnly Property Radius As Single
      Get
        Return Me.Bounds.Width * 0.5F
      End Get
    End Property
    Private ReadOnly Property BaseBounds As Rectangle
      Get
        Return GH_Convert.ToRectangle(Me.Bounds)
      End Get
    End Property
    ''' <summary>
    ''' The dial sits 12 pixels inside the base on every side, so it is 24 pixels narrower than the
    ''' knob; its center still equals Center, which the rotation code relies on.
    ''' </summary>
    Private ReadOnly Property DialBounds As Rectangle
      Get
        Dim b = Me.BaseBounds
        b.Inflate(-12, -12)
        Return b
      End Get
    End Property

    ''' <summary>
    ''' Only points inside the ellipse pick the knob, not the square corners of its bounds.
    ''' </summary>
    Public Overloads Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      Return GH_GraphicsUtil.IsPointInEllipse(Me.Bounds, point)
    End Function
    ''' <summary>
    ''' Window selection needs the whole square bounds inside the box. Crossing selection needs the
    ''' box's nearest point to the center to be within Radius, so the box must touch the circle. Any
    ''' other pick method never selects.
    ''' </summary>
    Public Overloads Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      Select Case method
        Case GH_PickBox.Window : Return box.Contains(Me.Bounds)
        Case GH_PickBox.Crossing
          Dim p = GH_GraphicsUtil.BoxClosestPoint(Me.Center, box)
          Dim d = GH_GraphicsUtil.Distance(p, Me.Center)
          Return d <= Me.Radius
        Case Else : Return False
      End Select
    End Function

    ''' <summary>
    ''' Any earlier drag is dropped first. A left click on the 6-pixel grip circle records the
    ''' current value and the first track point, then captures the mouse. A click in the 5-pixel
    ''' band around the grip is swallowed, so it neither drags the dial nor reaches the base
    ''' handling. Everything else goes to the base class.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      m_tuneData = Nothing
      If (e.Button = Windows.Forms.MouseButtons.Left) Then
        Dim dial = Me.DialGrip(Me.DialBounds)
        Dim grow = dial
        grow.Inflate(5F, 5F)

        If GH_GraphicsUtil.IsPointInEllipse(dial, e.CanvasLocation) Then
          m_tuneData = New TuningData
          m_tuneData.InitialValue = Me.Owner.Value
          m_tuneData.GrowTrack(e.CanvasLocation, Me.Center)
          Return GH_ObjectResponse.Capture
        ElseIf GH_GraphicsUtil.IsPointInEllipse(grow, e.CanvasLocation) Then
          Return GH_ObjectResponse.Handled
        End If
      End If

      Return MyBase.RespondToMouseDown(sender, e)
    End Function
    ''' <summary>
    ''' While captured, each left-button move adds a track point and recomputes the value from the
    ''' total turns since mouse down, so the result depends on the whole path, not on the last step.
    ''' Example: starting at 0.25 with Range 1, a quarter turn clockwise gives 0.25 + 0.25 × 1 = 0.5
    ''' before rounding and clamping.
    ''' </summary>
    Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = Windows.Forms.MouseButtons.Left) Then
        If m_tuneData IsNot Nothing Then
          ' Count is 1 only on the first move after mouse down, so a single undo record covers the
          ' whole drag.
          If m_tuneData.Track.Count = 1 Then Me.Owner.RecordUndoEvent("Dial Change")
          m_tuneData.GrowTrack(e.CanvasLocation, Me.Center)

          Dim turns = m_tuneData.TotalTurns
          Dim oldval = Me.Owner.Value

          ' Turns are signed, so turning back lowers the value. RepairValue then rounds to
          ' Decimals and clamps to the limits, and the solution is expired only if the value
          ' actually changed.
          Me.Owner.Value = CDec(m_tuneData.InitialValue + turns * Me.Owner.Range)
          Me.Owner.RepairValue()
          If Me.Owner.Value <> oldval Then Me.Owner.ExpireSolution(True)
          Return GH_ObjectResponse.Handled
        End If
      Else
        ' A move without the left button means the drag has ended, so the tracking data is
        ' discarded.
        m_tuneData = Nothing
      End If
      Return MyBase.RespondToMouseMove(sender, e)
    End Function
    ''' <summary>
    ''' Ends a drag: clearing the tracking data and returning Release frees the mouse capture, and
    ''' the canvas is redrawn.
    ''' </summary>
    Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (e.Button = Windows.Forms.MouseButtons.Left) Then
        If m_tuneData IsNot Nothing Then
          m_tuneData = Nothing
          sender.Invalidate()
          Return GH_ObjectResponse.Release
        End If
      End If
      Return MyBase.RespondToMouseUp(sender, e)
    End Function
    ''' <summary>
    ''' A double click anywhere on the knob opens the settings dialog.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      Me.Owner.DisplaySettingsWindow()
      Return GH_ObjectResponse.Handled
    End Function

    ''' <summary>
    ''' Adds a hint to the base tooltip; the grip is tested first because it lies inside the base
    ''' ellipse.
    ''' </summary>
    Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)
      MyBase.SetupTooltip(point, e)

      If GH_GraphicsUtil.IsPointInEllipse(Me.DialGrip(Me.DialBounds), point) Then
        e.Text &= " (click here to rotate dial)"
      ElseIf GH_GraphicsUtil.IsPointInEllipse(Me.BaseBounds, point) Then
        e.Text &= " (click here to move dial)"
      End If
    End Sub

    ''' <summary>
    ''' Draws only in the object channel and only when the bounds, grown by 10 pixels, are visible.
    ''' Order matters: base, dial, grip and value text are painted over each other in that order.
    ''' </summary>
    Protected Overrides Sub Render(canvas As Grasshopper.GUI.Canvas.GH_Canvas, graphics As System.Drawing.Graphics, channel As Grasshopper.GUI.Canvas.GH_CanvasChannel)
      Select Case channel
        Case Grasshopper.GUI.Canvas.GH_CanvasChannel.Objects
          If (canvas.Viewport.IsVisible(Me.Bounds, 10F) = False) Then Return

          GH_CapsuleRenderEngine.RenderOutputGrip(graphics, canvas.Viewport.Zoom, Me.OutputGrip, True)

          Me.DrawBase(graphics, canvas.Viewport.Zoom, Me.BaseBounds)
          Me.DrawDial(graphics, canvas.Viewport.Zoom, Me.DialBounds)
          Me.DrawGrip(graphics, canvas.Viewport.Zoom, Me.DialBounds)
          Me.DrawValue(graphics, canvas.Viewport.Zoom, Me.DialBounds)
      End Select
    End Sub
    ''' <summary>
    ''' Paints the round base in the normal palette, selected or not: a vertical gradient fill
    ''' darkened to 80%, a faint inner ring, tick marks, a white emboss and the rim. The alphas
    ''' scale with ZoomFadeMedium, for example 30 × 255 / 255 = 30 at a fade of 255, and each detail
    ''' is skipped when its alpha is too small.
    ''' </summary>
    Private Sub DrawBase(ByVal graphics As Graphics, ByVal zoom As Single, ByVal box As Rectangle)
      'Evaluate the brushes
      Dim be As Color = Utility.TernaryIf(Of Color)(Me.Selected, GH_Skin.palette_normal_selected.Edge, GH_Skin.palette_normal_standard.Edge)
      Dim bc As Color = Utility.TernaryIf(Of Color)(Me.Selected, GH_Skin.palette_normal_selected.Fill, GH_Skin.palette_normal_standard.Fill)
      Dim bx As Color = GH_GraphicsUtil.ScaleColour(bc, 0.8)

      'Main fill
      Dim fillBrush As New LinearGradientBrush(box, bc, bx, LinearGradientMode.Vertical)
      fillBrush.WrapMode = WrapMode.TileFlipXY
      graphics.FillEllipse(fillBrush, box)
      fillBrush.Dispose()

      'Inner rings
      Dim alphaInnerRing As Integer = CInt(30 * GH_Canvas.ZoomFadeMedium / 255)
      If (alphaInnerRing > 1) Then
        Dim innerPen As New Pen(Color.FromArgb(alphaInnerRing, be), 3)
        graphics.DrawEllipse(innerPen, box)
        innerPen.Dispose()
      End If

      'Markers
      Dim alphaMarkers As Integer = CInt(70 * GH_Canvas.ZoomFadeMedium / 255)
      ' Draws 72 ticks, one every 5 degrees, measured clockwise from the top (x uses sine, y uses
      ' minus cosine). Ticks at multiples of 30 degrees are 6 pixels long and the rest are 4, so
      ' 12 ticks stand out.
      If (alphaMarkers > 5) Then
        Dim markPen As New Pen(Color.FromArgb(alphaMarkers, be))
        Dim cx As Double = box.Left + 0.5 * box.Width
        Dim cy As Double = box.Top + 0.5 * box.Height
        Dim cr As Double = box.Width * 0.5
        For i As Integer = 0 To 359 Step 5
          Dim rad = ((2 * Math.PI) * CDbl(i)) / 360.0
          Dim ox As Single = CSng(cx + cr * Math.Sin(rad))
          Dim oy As Single = CSng(cy - cr * Math.Cos(rad))
          Dim ix As Single
          Dim iy As Single
          If (i Mod 30 = 0) Then
            ix = CSng(cx + (cr - 6) * Math.Sin(rad))
            iy = CSng(cy - (cr - 6) * Math.Cos(rad))
          Else
            ix = CSng(cx + (cr - 4) * Math.Sin(rad))
            iy = CSng(cy - (cr - 4) * Math.Cos(rad))
          End If
          graphics.DrawLine(markPen, ox, oy, ix, iy)
        Next
        markPen.Dispose()
      End If

      'Emboss
      Dim alphaEmboss As Integer = CInt(180 * GH_Canvas.ZoomFadeMedium / 255)
      If (alphaEmboss > 5) Then
        ' The emboss is drawn one pixel inside the rim with a gradient that fades from white at
        ' the top to transparent at the bottom.
        Dim re = Rectangle.Inflate(box, -1, -1)
        Dim bEmb As New LinearGradientBrush(box, Color.FromArgb(alphaEmboss, Color.White), Color.FromArgb(0, Color.White), LinearGradientMode.Vertical)
        bEmb.WrapMode = WrapMode.TileFlipXY
        Dim pEmb As New Pen(bEmb, 2)
        graphics.DrawEllipse(pEmb, re)
        bEmb.Dispose()
        pEmb.Dispose()
      End If

      'Outer rim
      Dim outerPen As New Pen(be)
      ' The opaque rim is drawn last so it covers the edges of the fill, ring and emboss.
      graphics.DrawEllipse(outerPen, box)
      outerPen.Dispose()
    End Sub
    ''' <summary>
    ''' Paints the dial in the hidden palette, using the rotated outline from DialPath for the fill,
    ''' a zoom-dependent glow, an emboss and the border.
    ''' </summary>
    Private Sub DrawDial(ByVal graphics As Graphics, ByVal zoom As Single, ByVal box As Rectangle)
      'Evaluate the brushes
      Dim be As Color = Utility.TernaryIf(Of Color)(Me.Selected, GH_Skin.palette_hidden_selected.Edge, GH_Skin.palette_hidden_standard.Edge)
      Dim bc As Color = Utility.TernaryIf(Of Color)(Me.Selected, GH_Skin.palette_hidden_selected.Fill, GH_Skin.palette_hidden_standard.Fill)
      Dim bx As Color = GH_GraphicsUtil.ScaleColour(bc, 0.8)

      'Render shape
      Dim path As GraphicsPath = Me.DialPath(box)
      Dim fillBrush As New LinearGradientBrush(box, bc, bx, LinearGradientMode.Vertical)
      fillBrush.WrapMode = WrapMode.TileFlipXY
      graphics.FillPath(fillBrush, path)
      fillBrush.Dispose()

      'Glow around shape
      Dim alphaGlow As Integer = GH_GraphicsUtil.BlendInteger(0.8, 1.0, 0, 30, zoom)
      If (alphaGlow > 5) Then
        Dim glowPen As New Pen(Color.FromArgb(alphaGlow, be), 3)
        glowPen.LineJoin = LineJoin.Round
        graphics.DrawPath(glowPen, path)
        glowPen.Dispose()
      End If

      'Emboss
      Dim alphaEmboss As Integer = CInt(135 * GH_Canvas.ZoomFadeMedium / 255)
      If (alphaEmboss > 1) Then
        Dim bEmb As New LinearGradientBrush(box, Color.FromArgb(alphaEmboss, Color.White), Color.FromArgb(0, Color.White), LinearGradientMode.Vertical)
        bEmb.WrapMode = WrapMode.TileFlipXY
        Dim pEmb As New Pen(bEmb, 4)
        ' The compound array strokes only the band from 60% to 100% of the 4-pixel width, so the
        ' highlight is a thin line along one side of the outline rather than a full 4-pixel
        ' stroke.
        pEmb.CompoundArray = New Single() {0.6F, 1.0F}
        pEmb.LineJoin = LineJoin.Round
        graphics.DrawPath(pEmb, path)
        bEmb.Dispose()
        pEmb.Dispose()
      End If

      'Dial border
      Dim dialPen As New Pen(be)
      graphics.DrawPath(dialPen, path)
      dialPen.Dispose()
      ' DialPath returns a new path on each call, so the caller disposes it here.
      path.Dispose()
    End Sub
    ''' <summary>
    ''' Draws the grip circle at the dial's rotated grip position and nothing when the medium zoom
    ''' fade is zero. The fill and edge alphas scale with the fade, for example 100 × 128 / 255
    ''' rounds to 50.
    ''' </summary>
    Private Sub DrawGrip(ByVal graphics As Graphics, ByVal zoom As Single, ByVal box As Rectangle)
      Dim alpha As Integer = GH_Canvas.ZoomFadeMedium
      If (alpha = 0) Then Return

      Dim ba As Integer = CInt(100 * alpha / 255)
      Dim bb As Integer = CInt(50 * alpha / 255)
      Dim be As Integer = CInt(200 * alpha / 255)

      Dim grip = Me.DialGrip(box)
      Dim bfill As New LinearGradientBrush(grip, Color.FromArgb(ba, Color.Black), Color.FromArgb(bb, Color.White), LinearGradientMode.Vertical)
      bfill.WrapMode = WrapMode.TileFlipXY
      graphics.FillEllipse(bfill, grip)
      bfill.Dispose()

      Dim bedge As New LinearGradientBrush(grip, Color.FromArgb(be, Color.Black), Color.FromArgb(0, Color.White), LinearGradientMode.Vertical)
      bedge.WrapMode = WrapMode.TileFlipXY
      Dim pedge As New Pen(bedge)
      graphics.DrawEllipse(pedge, grip)
      bedge.Dispose()
      pedge.Dispose()
    End Sub
    ''' <summary>
    ''' Writes the value in the middle of the dial, plus the nickname when it is set and is not
    ''' "Knob". Nothing is drawn below zoom 0.5 or when the low zoom fade is zero.
    ''' </summary>
    Private Sub DrawValue(ByVal graphics As Graphics, ByVal zoom As Single, ByVal box As Rectangle)
      If zoom < 0.5 Then Return
      Dim alpha As Integer = GH_Canvas.ZoomFadeLow
      If (alpha = 0) Then Return

      box.Inflate(-5, -5)
      ' Shrinks the text box to a band about 12 pixels tall, centred vertically. Example: a
      ' 50-pixel box gives pad = 25 − 6 = 19 and a height of 50 − 38 = 12.
      Dim pad As Integer = box.Height \ 2 - 6
      box.Inflate(0, -pad)

      Dim nick = Rectangle.Empty
      If (Me.Owner.NickName.Length > 0) Then
        If Not Me.Owner.NickName.Equals("Knob", StringComparison.OrdinalIgnoreCase) Then
          ' The nickname row moves up and the value row moves down by half a band, so the two rows
          ' sit just above and just below the centre.
          nick = box
          nick.Y -= box.Height \ 2
          box.Y += box.Height \ 2
        End If
      End If

      Dim valfmt As String = "{0:0}"
      ' Formats with exactly Decimals places; for example 2 gives "{0:0.00}", so 0.25 shows as
      ' 0.25, while zero decimals give a whole number.
      If Me.Owner.Decimals > 0 Then valfmt = "{0:0." & New String("0"c, Me.Owner.Decimals) & "}"
      Dim valstr = String.Format(valfmt, Me.Owner.Value)
      Try
        ' DisplayFormat wraps the formatted number, so "{0} mm" gives "0.25 mm". A bad format
        ' leaves the plain number and adds an error message to the owner.
        valstr = String.Format(Me.Owner.DisplayFormat, valstr)
      Catch ex As Exception
        Me.Owner.AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "Format error: " & ex.Message)
      End Try

      ' Crisp text at exactly 100% zoom, smooth text at any other zoom.
      If (zoom = 1.0F) Then graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText Else graphics.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
      Dim brush As New SolidBrush(Color.FromArgb(alpha, Color.White))
      If (nick.Height > 0) Then graphics.DrawString(Me.Owner.NickName, GH_FontServer.StandardBold, brush, nick, GH_TextRenderingConstants.CenterCenter)
      graphics.DrawString(valstr, GH_FontServer.StandardBold, brush, box, GH_TextRenderingConstants.CenterCenter)
      brush.Dispose()
    End Sub

    ''' <summary>
    ''' Builds the dial outline: an arc over 348 degrees that leaves a 12-degree gap at the top
    ''' (GDI+ puts 270 degrees at the top), closed by two lines to a peak 6 pixels above the dial,
    ''' forming a pointer. The whole shape is then rotated about Center by the owner's Angle in
    ''' degrees, so the pointer shows the value's fraction of Range.
    ''' </summary>
    Private Function DialPath(ByVal box As Rectangle) As GraphicsPath
      Dim path As New GraphicsPath
      Dim peak As New PointF(box.Left + 0.5F * box.Width, box.Top - 6)
      Dim ag As Single = 6

      path.AddArc(box, 270 + ag, 360 - 2 * ag)
      path.AddLine(path.GetLastPoint, peak)
      path.CloseFigure()

      Dim angle As Double = Me.Owner.Angle
      angle = RhinoMath.ToDegrees(angle)
      Dim m As New Matrix
      m.RotateAt(CSng(angle), Me.Center)
      path.Transform(m)
      m.Dispose()
      Return path
    End Function
    ''' <summary>
    ''' Places a grip of radius 6 whose centre is 12 pixels below the top of the dial box, rotated
    ''' about Center by the same angle as DialPath so it always sits under the pointer. Returns its
    ''' square bounding box, which mouse picking and tooltips also use.
    ''' </summary>
    Private Function DialGrip(ByVal box As Rectangle) As RectangleF
      Dim radius As Single = 6
      Dim grip As New PointF(box.Left + 0.5F * box.Width, box.Top + 2.0F * radius)

      Dim points() As PointF = New PointF() {grip}
      Dim angle As Double = Me.Owner.Angle
      angle = RhinoMath.ToDegrees(angle)
      Dim m As New Matrix
      m.RotateAt(CSng(angle), Me.Center)
      m.TransformPoints(points)
      m.Dispose()

      Dim x As Single = points(0).X
      Dim y As Single = points(0).Y
      Return New RectangleF(x - radius, y - radius, 2 * radius, 2 * radius)
    End Function
    ''' <summary>
    ''' Records one drag: the value at mouse down, plus each tracked point and its angle about the
    ''' knob centre.
    ''' </summary>
    Private Class TuningData
      Public InitialValue As Decimal
      Public Track As New List(Of PointF)
      Public Angles As New List(Of Double)

      ''' <summary>
      ''' Stores the point and its angle, normalised to 0 to 2π. A point exactly at the centre has
      ''' no direction and is ignored.
      ''' </summary>
      Public Sub GrowTrack(ByVal point As PointF, ByVal center As PointF)
        If point = center Then Return

        Dim angle As Double = Math.Atan2(point.Y - center.Y, point.X - center.X)
        If angle < 0 Then angle += 2 * Math.PI
        Me.Track.Add(point)
        Me.Angles.Add(angle)
      End Sub

      ''' <summary>
      ''' Sums the signed angle between consecutive samples, taking for each step whichever of da,
      ''' da + 2π or da − 2π is smallest in size, so crossing the 0/2π seam counts as a small step.
      ''' Example: from 350° to 10°, da is −340° and da + 2π is +20°, so 20° is added, giving 20 /
      ''' 360 ≈ 0.056 turns. Fewer than two samples give zero.
      ''' </summary>
      Public Function TotalTurns() As Double

        Dim total As Double = 0
        For i As Integer = 1 To Me.Angles.Count - 1
          Dim a0 As Double = Me.Angles(i - 1)
          Dim a1 As Double = Me.Angles(i - 0)
          Dim da As Double = a1 - a0
          Dim da_a As Double = a1 - (a0 - 2 * Math.PI)
          Dim da_b As Double = a1 - (a0 + 2 * Math.PI)
          If Math.Abs(da) <= Math.Abs(da_a) AndAlso Math.Abs(da) <= Math.Abs(da_b) Then total += da _
            Else If Math.Abs(da_a) <= Math.Abs(da) AndAlso Math.Abs(da_a) <= Math.Abs(da_b) Then total += da_a _
              Else total += da_b
        Next

        Return total / (2 * Math.PI)
      End Function
    End Class

  End Class

  ''' <summary>
  ''' Holds the knob's settings; Value may run past one Range, and Angle uses only its position
  ''' within one Range to orient the dial.
  ''' </summary>
  Public Class GH_DialKnob
    Inherits GH_Param(Of Types.GH_Number)
    Implements IGH_StateAwareObject

    Public Sub New()
      MyBase.New(New GH_InstanceDescription("Control Knob", "Knob", "A radial dial knob for settings numbers", "Params", "Input"))
      Me.Value = 0.25

    End Sub

    Public Overrides Sub CreateAttributes()
      m_attributes = New GH_DialKnobAttributes(Me)
    End Sub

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
    Public Overrides ReadOnly Property ComponentGuid As System.Guid
      Get
        Return New Guid("{BCAC2747-348B-4edd-AE1F-77A782CEBBDD}")
      End Get
    End Property

    ''' <summary>
    ''' The output is always a single number on path {0}, rebuilt from Value each time data is
    ''' collected.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()
      m_data.Clear()
      m_data.Append(New Types.GH_Number(Me.Value), New GH_Path(0))
    End Sub

#Region "Properties"
    Public Property Minimum() As Decimal
      Get
        Return m_minimum
      End Get
      Set(ByVal value As Decimal)
        m_minimum = value
      End Set
    End Property
    Private m_minimum As Decimal = 0

    Public Property Maximum() As Decimal
      Get
        Return m_maximum
      End Get
      Set(ByVal value As Decimal)
        m_maximum = value
      End Set
    End Property
    Private m_maximum As Decimal = 10

    ''' <summary>
    ''' Shadows the base member; the knob keeps its value as a Decimal here and turns it into a
    ''' GH_Number only when data is collected.
    ''' </summary>
    Public Shadows Property Value() As Decimal
      Get
        Return m_value
      End Get
      Set(ByVal value As Decimal)
        m_value = value
      End Set
    End Property
    Private m_value As Decimal = 0.25

    ''' <summary>
    ''' Range is the change in Value for one full turn of the dial.
    ''' </summary>
    Public Property Range() As Decimal
      Get
        Return m_range
      End Get
      Set(ByVal value As Decimal)
        m_range = value
      End Set
    End Property
    Private m_range As Decimal = 1

    Public Property Decimals() As Integer
      Get
        Return m_decimals
      End Get
      Set(ByVal value As Integer)
        ' Clamped to 0–6, so 9 becomes 6 and −1 becomes 0.
        m_decimals = Math.Min(Math.Max(value, 0), 6)
      End Set
    End Property
    Private m_decimals As Integer = 2

    Public Property Limit() As Boolean
      Get
        Return m_limit
      End Get
      Set(ByVal value As Boolean)
        m_limit = value
      End Set
    End Property
    Private m_limit As Boolean = True

    Public Property DisplayFormat() As String
      Get
        Return m_display
      End Get
      Set(value As String)
        ' A null or empty format becomes "{0}", which shows the number unchanged.
        If String.IsNullOrEmpty(value) Then value = "{0}"
        m_display = value
      End Set
    End Property
    Private m_display As String = "{0}"
#End Region

    ''' <summary>
    ''' Returns where Value falls within one Range, in radians from 0 up to but not including 2π.
    ''' Floor keeps negative values in that range: Value −0.25 with Range 1 gives −0.25 − (−1) =
    ''' 0.75, which is 1.5π. A zero Range returns 0 to avoid dividing by zero.
    ''' </summary>
    Public Function Angle() As Double
      If Me.Range = 0.0 Then Return 0

      Dim fraction As Double = 0
      fraction = (Me.Value / Me.Range)
      fraction -= Math.Floor(fraction)
      fraction = fraction * 2.0 * Math.PI
      Return fraction
    End Function

    ''' <summary>
    ''' Rounds Value to Decimals places and, when Limit is on, clamps it to the rounded Minimum and
    ''' Maximum; bounds equal to Decimal.MinValue or MaxValue are skipped. Example: with Decimals 2
    ''' and Maximum 10, 10.237 becomes 10.24 and then 10. The maximum is applied last, so it wins if
    ''' Minimum exceeds Maximum.
    ''' </summary>
    Public Sub RepairValue()
      Me.Value = Math.Round(Me.Value, Me.Decimals)
      If Me.Limit Then
        If Me.Minimum > Decimal.MinValue Then Me.Value = Math.Max(Me.Value, Math.Round(Me.Minimum, Me.Decimals))
        If Me.Maximum < Decimal.MaxValue Then Me.Value = Math.Min(Me.Value, Math.Round(Me.Maximum, Me.Decimals))
      End If
    End Sub

    ''' <summary>
    ''' Adds a bold Edit… item that opens the same dialog as a double click.
    ''' </summary>
    Public Overrides Sub AppendAdditionalMenuItems(ByVal menu As ToolStripDropDown)
      Dim item = GH_DocumentObject.Menu_AppendItem(menu, "Edit…", AddressOf Me.Menu_EditClicked)
      item.Font = GH_FontServer.NewFont(item.Font, FontStyle.Bold)
    End Sub
    Private Sub Menu_EditClicked(sender As Object, e As EventArgs)
      DisplaySettingsWindow()
    End Sub

    ''' <summary>
    ''' Fills the modal dialog with the current settings and copies them back only when it closes
    ''' with OK and reports changes. The undo record is made before any property changes, so undo
    ''' restores the old settings.
    ''' </summary>
    Public Sub DisplaySettingsWindow()
      Dim dialog As New GH_ControlKnobOptionsForm()
      dialog.KnobName = Me.NickName
      dialog.DisplayFormat = Me.DisplayFormat
      dialog.LimitValue = Me.Limit
      dialog.MinimumValue = Me.Minimum
      dialog.MaximumValue = Me.Maximum
      dialog.Range = Me.Range
      dialog.Value = Me.Value
      dialog.Decimals = Me.Decimals

      GH_WindowsFormUtil.CenterFormOnCursor(dialog, True)
      Dim rc = dialog.ShowDialog(Instances.DocumentEditor)
      If (rc <> Windows.Forms.DialogResult.OK) Then Return
      If Not dialog.Modified Then Return

      Me.RecordUndoEvent("Knob Settings")
      Me.NickName = dialog.KnobName
      Me.DisplayFormat = dialog.DisplayFormat
      Me.Limit = dialog.LimitValue
      Me.Minimum = dialog.MinimumValue
      Me.Maximum = dialog.MaximumValue
      Me.Range = dialog.Range
      Me.Value = dialog.Value
      Me.Decimals = dialog.Decimals
      Me.ExpireSolution(True)
    End Sub

    ''' <summary>
    ''' Returns the value as text for LoadState to read back.
    ''' </summary>
    Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
      ' ToString and Decimal.Parse both use the invariant culture.
      Return m_value.ToString(System.Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Parses text produced by SaveState and repairs the result. Text that fails to parse is
    ''' ignored, and the current value stays.
    ''' </summary>
    Public Sub LoadState(state As String) Implements IGH_StateAwareObject.LoadState
      Try
        m_value = Decimal.Parse(state, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture)
        RepairValue()
      Catch
      End Try
    End Sub

    ''' <summary>
    ''' Stores the knob settings in a DialData chunk ahead of the base data.
    ''' </summary>
    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      Dim chunk = writer.CreateChunk("DialData")
      chunk.SetDecimal("Minimum", Me.Minimum)
      chunk.SetDecimal("Maximum", Me.Maximum)
      chunk.SetDecimal("Range", Me.Range)
      chunk.SetDecimal("Value", Me.Value)
      chunk.SetBoolean("Limit", Me.Limit)
      chunk.SetInt32("Decimals", Me.Decimals)
      Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Resets every setting to its default first, so a missing chunk or key leaves that default.
    ''' The fields are read directly, bypassing the property setters, and RepairValue then rounds
    ''' and clamps the loaded value.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Me.Minimum = 0.0
      Me.Maximum = 10.0
      Me.Value = 0.0
      Me.Range = 1.0
      Me.Decimals = 2
      Me.Limit = True

      Dim chunk = reader.FindChunk("DialData")
      If chunk IsNot Nothing Then
        chunk.TryGetDecimal("Minimum", m_minimum)
        chunk.TryGetDecimal("Maximum", m_maximum)
        chunk.TryGetDecimal("Value", m_value)
        chunk.TryGetDecimal("Range", m_range)
        chunk.TryGetBoolean("Limit", m_limit)
        chunk.TryGetInt32("Decimals", m_decimals)
      End If

      Me.RepairValue()
      Return MyBase.Read(reader)
    End Function

  End Class

End Namespace
