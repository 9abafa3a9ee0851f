Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel.Attributes

Namespace Grasshopper.Kernel.Special
  ''' <summary>
  ''' Canvas look of a timer: an icon box with its input grip, the interval as text, and an arrow
  ''' on the right. Dragging from the arrow links the timer to target objects; the links are drawn
  ''' as dotted wires from the arrow tip to the targets.
  ''' </summary>
  Public Class GH_TimerAttributes
    Inherits GH_Attributes(Of GH_Timer)

    ''' <summary>
    ''' The content box is the 30 by 30 icon square at the pivot. The input grip, the text position,
    ''' the arrow's back end and part of the pick test are all taken from it.
    ''' </summary>
    Private m_contentBox As RectangleF
    ''' <summary>
    ''' These are cached arrow outlines built by CreateArrow. ExpireLayout disposes them, and Layout
    ''' or Render rebuilds them.
    ''' </summary>
    Private r_arrowshape As GraphicsPath
    Private r_arrowface1 As GraphicsPath, r_arrowface2 As GraphicsPath

    Public Sub New(ByVal owner As GH_Timer)
      MyBase.New(owner)
    End Sub

    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property PathName As String
      Get
        ' The interval is shown as raw milliseconds here, not in the short form of IntervalText.
        Return String.Format("{0} (timer: {1}ms)", Owner.NickName, Owner.Interval)
      End Get
    End Property

    Public Overrides Property ContentBox As RectangleF
      Get
        Return m_contentBox
      End Get
      Set(value As RectangleF)
        m_contentBox = value
      End Set
    End Property

    Public Overrides ReadOnly Property InputGrip As PointF
      Get
        ' The input grip sits on the left edge of the icon box, halfway down.
        Return New PointF(m_contentBox.Left, 0.5F * (m_contentBox.Top + m_contentBox.Bottom))
      End Get
    End Property

    ''' <summary>The interval as shown: 500 gives "500ms", 2500 gives "2.5s", 12000 gives "12s".</summary>
    Private Function IntervalText() As String
      ' At the boundaries, 999 gives "999ms" and 1000 gives "1.0s". 9999 gives "10.0s", because
      ' 9.999 rounds in the one-decimal format, while 10000 switches to "10s".
      If Owner.Interval < 1000 Then Return String.Format("{0}ms", Owner.Interval)
      If Owner.Interval < 10000 Then Return String.Format("{0:0.0}s", 0.001 * Owner.Interval)
      Return String.Format("{0:0}s", 0.001 * Owner.Interval)
    End Function

    Public Overrides Sub ExpireLayout()
      MyBase.ExpireLayout()
      ' GraphicsPath holds unmanaged resources, so the old paths are disposed before the
      ' references are cleared. Leaving them Nothing makes the next Layout or Render build new
      ' ones.
      If r_arrowshape IsNot Nothing Then r_arrowshape.Dispose()
      If r_arrowface1 IsNot Nothing Then r_arrowface1.Dispose()
      If r_arrowface2 IsNot Nothing Then r_arrowface2.Dispose()
      r_arrowshape = Nothing
      r_arrowface1 = Nothing
      r_arrowface2 = Nothing
    End Sub

    Protected Overrides Sub Layout()
      ' The pivot is converted to an integer point before anything is derived from it.
      Pivot = GH_Convert.ToPoint(Pivot)
      m_contentBox = New RectangleF(Pivot, New SizeF(30, 30))
      Dim textWidth As Single = GH_FontServer.MeasureString(IntervalText(), GH_FontServer.Standard).Width
      ' The width is the 30-unit icon box, plus the text, plus a 4-unit gap, plus 30 units for the
      ' arrow; the height is that of the icon box. For example, 40-unit text gives a box of 104 by
      ' 30.
      Bounds = New RectangleF(Pivot.X, Pivot.Y, m_contentBox.Width + textWidth + 4 + 30, m_contentBox.Height)
      CreateArrow()
    End Sub

    ''' <summary>
    ''' The shaft runs from just inside the icon box over the middle half of the height; the head
    ''' spans the full height and ends in a tip at the right middle of the bounds.
    ''' </summary>
    Private Sub CreateArrow()
      Dim box As RectangleF = Bounds
      ' The x stops are the shaft start (inside the icon box), the head's back, the head's
      ' shoulder, the tip of the face triangles, and the point.
      Dim aX As Integer = Convert.ToInt32(m_contentBox.Right - 5)
      Dim bX As Integer = Convert.ToInt32(box.Right - 0.5F * box.Height - 5)
      Dim cX As Integer = Convert.ToInt32(box.Right - 0.5F * box.Height)
      Dim dX As Integer = Convert.ToInt32(box.Right - 5)
      Dim eX As Integer = Convert.ToInt32(box.Right)

      ' The y stops are the top edge, the quarter, the middle, the three-quarter mark and the
      ' bottom edge.
      Dim aY As Integer = Convert.ToInt32(box.Top)
      Dim bY As Integer = Convert.ToInt32(box.Top + 0.25F * box.Height)
      Dim cY As Integer = Convert.ToInt32(box.Top + 0.5F * box.Height)
      ' With Bounds at (0,0) and a size of 104 by 30, the stops come out as x 25, 84, 89, 99, 104
      ' and y 0, 8, 15, 22, 30. Convert.ToInt32 rounds 7.5 and 22.5 to the even neighbour.
      Dim dY As Integer = Convert.ToInt32(box.Top + 0.75F * box.Height)
      Dim eY As Integer = Convert.ToInt32(box.Bottom)

      ' The outline runs along the top of the shaft, up the back of the head to the top edge, out
      ' to the point, then mirrors back along the bottom.
      r_arrowshape = New GraphicsPath()
      r_arrowshape.AddLine(aX, bY, bX, bY)
      r_arrowshape.AddLine(bX, bY, bX, aY)
      r_arrowshape.AddLine(bX, aY, cX, aY)
      r_arrowshape.AddLine(cX, aY, eX, cY)
      r_arrowshape.AddLine(eX, cY, cX, eY)
      r_arrowshape.AddLine(cX, eY, bX, eY)
      r_arrowshape.AddLine(bX, eY, bX, dY)
      r_arrowshape.AddLine(bX, dY, aX, dY)
      r_arrowshape.CloseAllFigures()

      ' This upper face, from the top shoulder to the point and back along the middle line to dX,
      ' is filled lighter than the body.
      r_arrowface1 = New GraphicsPath()
      r_arrowface1.AddLine(bX, aY, cX, aY)
      r_arrowface1.AddLine(cX, aY, eX, cY)
      r_arrowface1.AddLine(eX, cY, dX, cY)
      r_arrowface1.CloseAllFigures()

      ' This lower face mirrors the upper one below the middle line and is filled darker.
      r_arrowface2 = New GraphicsPath()
      r_arrowface2.AddLine(bX, eY, cX, eY)
      r_arrowface2.AddLine(cX, eY, eX, cY)
      r_arrowface2.AddLine(eX, cY, dX, cY)
      r_arrowface2.CloseAllFigures()
    End Sub

    Public Function IsArrowPoint(ByVal pt As PointF) As Boolean
      ' Before the first layout there is no arrow, so no point hits it.
      If r_arrowshape Is Nothing Then Return False
      Return r_arrowshape.IsVisible(pt)
    End Function

    Public Overrides Function IsPickRegion(ByVal point As PointF) As Boolean
      ' Only the icon box and the arrow count for a point pick; the interval text between them
      ' does not.
      If m_contentBox.Contains(point) Then Return True
      Return IsArrowPoint(point)
    End Function
    Public Overrides Function IsPickRegion(ByVal box As RectangleF, ByVal method As GH_PickBox) As Boolean
      Select Case method
        Case GH_PickBox.Window
          ' Window picking needs the whole Bounds inside the box, text area included.
          Return box.Contains(Bounds)
        Case GH_PickBox.Crossing
          ' For crossing picks, boxes that miss Bounds are rejected cheaply first. Touching the
          ' icon box is then enough; otherwise the exact arrow shape is tested.
          If Not box.IntersectsWith(Bounds) Then Return False
          If box.IntersectsWith(m_contentBox) Then Return True
          If r_arrowshape Is Nothing Then Return False
          Using region As New Region(r_arrowshape)
            region.Intersect(box)
            Using identity As New Matrix()
              ' The intersected region has scans only if some part of the arrow lies inside the
              ' box; the identity matrix keeps the scans in canvas coordinates.
              Return region.GetRegionScans(identity).Length > 0
            End Using
          End Using
      End Select
      ' Any other pick method never picks the timer.
      Return False
    End Function

    ''' <summary>A left press on the arrow starts dragging a link to a target object.</summary>
    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button = MouseButtons.Left AndAlso IsArrowPoint(e.CanvasLocation) Then
        ' The new interaction takes over the following mouse events to drag out a link, so the
        ' base class does not start a normal drag.
        sender.ActiveInteraction = New GH_Timer.GH_TimerTargetInteraction(Owner, sender, e)
        Return GH_ObjectResponse.Handled
      End If
      Return MyBase.RespondToMouseDown(sender, e)
    End Function

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Wires
          ' Incoming source wires are drawn whatever DrawWires says; that flag only hides the
          ' links to targets.
          If Owner.SourceCount > 0 Then RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)
          If Not Owner.DrawWires Then Return
          Dim colour As Color
          ' Locked timers draw their links with alpha 50, so they look faded next to enabled ones.
          If Not Owner.Locked Then
            colour = If(Selected, Color.FromArgb(0, 100, 0), Color.Black)
          Else
            colour = If(Selected, Color.FromArgb(50, 0, 100, 0), Color.FromArgb(50, Color.Black))
          End If
          For index As Integer = 0 To Owner.TargetCount - 1
            Dim target As IGH_DocumentObject = Owner.Target(index)
            ' Targets that are Nothing or have no attributes are skipped, since there are no
            ' bounds to aim at.
            If target Is Nothing OrElse target.Attributes Is Nothing Then Continue For
            Dim A As PointF = OutputGrip
            ' The link runs from the arrow tip to the nearest point on the target's bounds.
            Dim B As PointF = GH_GraphicsUtil.BoxClosestArcPoint(A, target.Attributes.Bounds)
            RenderTimerConnection(graphics, A, B, colour)
          Next

        Case GH_CanvasChannel.Objects
          ' The arrow is rebuilt here if the layout was expired and Layout has not run again,
          ' because the fills below need the paths.
          If r_arrowshape Is Nothing Then CreateArrow()
          ' Red while enabled and no global abort is set; grey otherwise.
          Dim timer_colour As Color
          If Not Owner.Locked AndAlso Not GH_Timer.GlobalAbort Then
            timer_colour = Color.FromArgb(240, 0, 45)
          Else
            timer_colour = Color.FromArgb(220, 220, 220)
          End If
          ' Selection shifts the base colour, and the lighter and darker face colours below are
          ' derived from the result.
          If Selected Then timer_colour = GH_GraphicsUtil.OffsetColour(timer_colour, -60, 10, -100)
          Using body As New SolidBrush(timer_colour),
                top As New SolidBrush(GH_GraphicsUtil.OffsetColour(timer_colour, 60)),
                bottom As New SolidBrush(GH_GraphicsUtil.OffsetColour(timer_colour, -60)),
                edge As New Pen(Color.Black, 1)
            graphics.FillPath(body, r_arrowshape)
            graphics.FillPath(top, r_arrowface1)
            graphics.FillPath(bottom, r_arrowface2)
            graphics.DrawPath(edge, r_arrowshape)
          End Using

          Dim text As String = IntervalText()
          Dim size As SizeF = GH_FontServer.MeasureString(text, GH_FontServer.Standard)
          ' The text starts 2 units right of the icon box, inside the 4-unit gap reserved in
          ' Layout, and is centred vertically on the box.
          graphics.DrawString(text, GH_FontServer.Standard, Brushes.Black, m_contentBox.Right + 2, m_contentBox.Top + 0.5F * m_contentBox.Height - 0.5F * size.Height)

          Dim palette As GH_Palette = GH_Palette.White
          ' Errors and warnings switch the icon box to their palettes; any other message level
          ' keeps it white.
          Select Case Owner.RuntimeMessageLevel
            Case GH_RuntimeMessageLevel.Error : palette = GH_Palette.Error
            Case GH_RuntimeMessageLevel.Warning : palette = GH_Palette.Warning
          End Select
          Using box As GH_Capsule = GH_Capsule.CreateCapsule(m_contentBox, palette, 3, 0)
            box.AddInputGrip(InputGrip.Y)
            box.Render(graphics, Selected, Owner.Locked, False)
          End Using
          ' While the global abort is set, the error icon replaces the owner's icon; drawing is
          ' skipped if the chosen image is Nothing.
          Dim icon As Image = If(GH_Timer.GlobalAbort, CType(My.Resources.Error_24x24, Image), Owner.Icon_24x24)
          If icon IsNot Nothing Then
            ' The 24-unit icon is centred in the 30-unit box, which leaves 3 units on each side.
            Dim x As Integer = Convert.ToInt32(m_contentBox.Left + 0.5 * m_contentBox.Width) - 12
            Dim y As Integer = Convert.ToInt32(m_contentBox.Top + 0.5 * m_contentBox.Height) - 12
            graphics.DrawImage(icon, x, y, 24, 24)
          End If
      End Select
    End Sub

    ''' <summary>
    ''' Draws a dotted link from A to B: a straight line when both are level, otherwise an arc that
    ''' leaves A heading right, followed by a straight piece when B lies left of A.
    ''' </summary>
    Public Shared Sub RenderTimerConnection(ByVal g As Graphics, ByVal pt_A As PointF, ByVal pt_B As PointF, ByVal col As Color)
      ' Identical points draw nothing.
      If pt_A = pt_B Then Return

      Using pen As New Pen(col, 5)
        pen.StartCap = LineCap.Round
        pen.DashCap = DashCap.Round
        pen.EndCap = LineCap.Round
        ' Dash lengths scale with the pen width: a 0.01 dash and a 3 unit gap, which round caps
        ' turn into dots.
        pen.DashPattern = New Single() {0.01F / pen.Width, 3.0F / pen.Width}

        ' Points within 1 unit of the same height are joined with a straight line, without solving
        ' an arc.
        If Math.Abs(pt_B.Y - pt_A.Y) < 1 Then
          g.DrawLine(pen, pt_A, pt_B)
          Return
        End If

        Dim jPoint As PointF = pt_B
        ' When B is left of A, the arc only goes to the point level with B directly above or below
        ' A, and a straight piece then runs left. For example, A (100,50) and B (40,80) give an
        ' arc to (100,80) and then a line to (40,80).
        If pt_B.X < pt_A.X Then jPoint.X = pt_A.X

        Using path As New GraphicsPath()
          Dim box As RectangleF, angle As Single, sweep As Single
          ' The arc leaves A tangent to the +X direction. If no arc can be solved, a straight line
          ' to jPoint is used instead.
          If GH_GraphicsUtil.SolveArc(pt_A, jPoint, New SizeF(1, 0), box, angle, sweep) Then
            path.AddArc(box, angle, sweep)
          Else
            path.AddLine(pt_A, jPoint)
          End If
          If pt_B.X < jPoint.X Then path.AddLine(jPoint, pt_B)
          g.DrawPath(pen, path)
        End Using
      End Using
    End Sub
  End Class
End Namespace
