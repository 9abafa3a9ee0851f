' Drags the canvas document's objects apart along one axis, opening a gap at the press point. The
' constructor stores each non-group object's attributes and pivot, creates an undo pivot record,
' hooks post-paint and starts auto panning; Destroy reverses the last two. Each move stores the
' current point, and SplitObjects recomputes every pivot from the stored originals. The paint
' handler draws the hatched band, an arrow and a hint. Alt switches axis, Escape restores the
' pivots, and mouse up records the undo event if the mouse moved.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Undo

Namespace Grasshopper.GUI.Canvas.Interaction
  Public Class GH_SplitInteraction
    Inherits GH_AbstractInteraction

#Region "Members"

    ''' <summary>
    ''' Parallel to m_pivots: entry i of each belongs to the same object, which AddAttribute keeps
    ''' true by appending to both lists.
    ''' </summary>
    Private m_attributes As New List(Of IGH_Attributes)
    Private m_pivots As New List(Of PointF)
    Private m_undoRecord As GH_UndoRecord
    ''' <summary>
    ''' Starts True, so a Menu key-down is ignored until a Menu key-up has cleared it; this also
    ''' keeps key repeat from toggling the mode again.
    ''' </summary>
    Private m_altDown As Boolean = True
    Private m_mode As SplitMode = SplitMode.None

    ''' <summary>
    ''' m_p0 is the canvas-space press point and stays fixed; m_p1 follows the mouse.
    ''' </summary>
    Private m_p0 As PointF
    Private m_p1 As PointF

    ''' <summary>
    ''' Half the arrow shaft thickness in screen pixels; the other arrow dimensions are multiples of
    ''' it.
    ''' </summary>
    Private Const ArrowSize As Integer = 25

    Private Enum SplitMode
      None
      Vertical
      Horizontal
    End Enum

#End Region

#Region "Constructors"
    Public Sub New(ByVal canvas As GH_Canvas, ByVal e As GH_CanvasMouseEvent)
      MyBase.New(canvas, e, True)
      ' The mode starts Vertical, so a plain drag separates objects left and right.
      Me.m_mode = SplitMode.Vertical
      Me.m_p0 = e.CanvasLocation
      Me.m_p1 = Me.m_p0

      ' Without a document nothing is collected, no undo record is made, and neither the paint
      ' handler nor auto panning is started.
      If (canvas.Document IsNot Nothing) Then

        For Each o As IGH_DocumentObject In canvas.Document.Objects
          'Do not add attributes for grouped objects
          If Not TypeOf (o) Is Kernel.Special.GH_Group Then
            Me.AddAttribute(o.Attributes)
          End If
        Next

        Dim objs As New List(Of IGH_DocumentObject)
        For Each att As IGH_Attributes In Me.m_attributes
          objs.Add(att.DocObject)
        Next
        ' The record is created here, before any pivot has moved, and is only recorded in
        ' RespondToMouseUp.
        Me.m_undoRecord = Me.m_Owner.Document.UndoUtil.CreatePivotEvent("Split", objs)

        AddHandler canvas.CanvasPostPaintObjects, New GH_Canvas.CanvasPostPaintObjectsEventHandler(AddressOf Me.CanvasPostPaintObjects)
        canvas.StartAutoPan()
      End If
    End Sub

    Public Overrides Sub Destroy()
      m_Owner.StopAutoPan()

      ' A new delegate to the same method of the same instance matches the one added in the
      ' constructor, so the handler is detached.
      RemoveHandler Me.m_Owner.CanvasPostPaintObjects, New GH_Canvas.CanvasPostPaintObjectsEventHandler(AddressOf Me.CanvasPostPaintObjects)
      MyBase.Destroy()
    End Sub
#End Region

#Region "Standard Overrides"
    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      MyBase.RespondToMouseMove(sender, e)
      m_p1 = e.CanvasLocation

      If m_IsActive = False Then Return GH_ObjectResponse.Ignore

      SplitObjects()
      sender.Refresh()

      Return GH_ObjectResponse.Ignore
    End Function
    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      'Don't record an event if the mouse hasn't been moved.
      If e.CanvasLocation <> m_CanvasMouseDown AndAlso Me.m_undoRecord IsNot Nothing Then
        sender.Document.UndoUtil.RecordEvent(Me.m_undoRecord)
      End If
      Owner.Document.Modified()
      Return GH_ObjectResponse.Release
    End Function

    Public Overrides Function RespondToKeyDown(sender As GH_Canvas, e As KeyEventArgs) As GH_ObjectResponse
      Select Case e.KeyCode
        Case Keys.Cancel, Keys.Escape
          ' The stored pivots are put back before Release is returned, and no undo event is
          ' recorded on this path.
          RestoreObjects()
          Return GH_ObjectResponse.Release

        Case Keys.Menu
          If m_altDown Then Return GH_ObjectResponse.Ignore
          m_altDown = True

          ' SplitObjects always starts from the stored pivots, so toggling drops the offset along
          ' the old axis and applies the current drag along the new one.
          If m_mode = SplitMode.Horizontal Then
            m_mode = SplitMode.Vertical
          Else
            m_mode = SplitMode.Horizontal
          End If

          SplitObjects()
          sender.Invalidate()
          Return GH_ObjectResponse.Ignore

      End Select

      Return GH_ObjectResponse.Ignore
    End Function

    Public Overrides Function RespondToKeyUp(sender As GH_Canvas, e As KeyEventArgs) As GH_ObjectResponse
      If e.KeyCode = Keys.Menu Then
        m_altDown = False
        Return GH_ObjectResponse.Ignore
      End If

      Return MyBase.RespondToKeyUp(sender, e)
    End Function
#End Region

#Region "Methods"
    Public Sub AddAttribute(ByVal Attribute As IGH_Attributes)
      m_attributes.Add(Attribute)
      m_pivots.Add(Attribute.Pivot)
    End Sub

    Private Sub RestoreObjects()
      For i = 0 To m_attributes.Count - 1
        m_attributes(i).Pivot = m_pivots(i)
        ' ExpireLayout followed by PerformLayout lets each object lay itself out again at its
        ' restored pivot.
        m_attributes(i).ExpireLayout()
        m_attributes(i).PerformLayout()
      Next
    End Sub
    ''' <summary>
    ''' A pivot moves by the full drag distance only when it lies on the side of m_p0 that the drag
    ''' heads toward. In Vertical mode with m_p0.X at 100, dragging to 160 gives dx 60, so a pivot
    ''' at 150 goes to 210, while pivots at 90 and at exactly 100 stay. Dragging to 40 moves the
    ''' pivot at 90 to 30 instead. Because it works from m_pivots each time, repeated calls never
    ''' add up.
    ''' </summary>
    Private Sub SplitObjects()

      Dim dx As Single = m_p1.X - m_p0.X
      Dim dy As Single = m_p1.Y - m_p0.Y

      For i = 0 To m_attributes.Count - 1

        Dim pt As PointF = m_pivots(i)

        Select Case m_mode
          Case SplitMode.Vertical
            If dx < 0 Then
              If pt.X < m_p0.X Then pt.X += dx
            Else
              If pt.X > m_p0.X Then pt.X += dx
            End If
          Case SplitMode.Horizontal
            If dy < 0 Then
              If pt.Y < m_p0.Y Then pt.Y += dy
            Else
              If pt.Y > m_p0.Y Then pt.Y += dy
            End If
        End Select

        m_attributes(i).Pivot = pt
        m_attributes(i).ExpireLayout()
        m_attributes(i).PerformLayout()
      Next
    End Sub

    Private Sub CanvasPostPaintObjects(ByVal canvas As GH_Canvas)

      DrawSplitArea(canvas)
      DrawAltMessage(canvas)

    End Sub

    ''' <summary>
    ''' The band runs from the press coordinate to the current one on the split axis and spans the
    ''' visible region on the other, drawn in control pixels.
    ''' </summary>
    Private Sub DrawSplitArea(ByVal canvas As GH_Canvas)

      Dim y1, y2, x1, x2 As Single

      Select Case m_mode
        Case SplitMode.None
          Return
        Case SplitMode.Vertical
          y1 = canvas.Viewport.VisibleRegion.Top
          y2 = canvas.Viewport.VisibleRegion.Bottom
          x1 = m_p0.X
          x2 = m_p1.X
        Case SplitMode.Horizontal
          y1 = m_p0.Y
          y2 = m_p1.Y
          x1 = canvas.Viewport.VisibleRegion.Left
          x2 = canvas.Viewport.VisibleRegion.Right
      End Select

      y1 = canvas.Viewport.ProjectY(y1)
      y2 = canvas.Viewport.ProjectY(y2)

      x1 = canvas.Viewport.ProjectX(x1)
      x2 = canvas.Viewport.ProjectX(x2)

      ' The band extends 5 pixels beyond the projected visible region along its length.
      If m_mode = SplitMode.Vertical Then
        y1 -= 5
        y2 += 5
      Else
        x1 -= 5
        x2 += 5
      End If

      Dim region As RectangleF
      ' Min and Max order the sides, since the drag can run either way from m_p0.
      If m_mode = SplitMode.Vertical Then
        region = RectangleF.FromLTRB(Math.Min(x1, x2), y1, Math.Max(x1, x2), y2)
      Else
        region = RectangleF.FromLTRB(x1, Math.Min(y1, y2), x2, Math.Max(y1, y2))
      End If
      Dim brush As New System.Drawing.Drawing2D.HatchBrush(Drawing2D.HatchStyle.ZigZag, Color.FromArgb(100, Color.White), Color.FromArgb(150, Color.White))
      Dim pen As New Pen(Color.Black)
      pen.DashPattern = New Single() {2, 2}

      ' The current transform is kept and restored at the end because the band and arrow are drawn
      ' in control pixels.
      Dim transform As Drawing2D.Matrix = canvas.Graphics.Transform
      canvas.Graphics.ResetTransform()

      Dim arrow As Drawing2D.GraphicsPath = Nothing
      ' The shaft starts at the projected press point, and the tip goes to the projected current
      ' coordinate, x2 or y2, so the arrow points along the drag. With no offset on the active
      ' axis, no arrow is drawn.
      Dim tip As Point = GH_Convert.ToPoint(canvas.Viewport.ProjectPoint(m_p0))
      Select Case m_mode
        Case SplitMode.Vertical
          If (m_p1.X > m_p0.X) Then
            arrow = ArrowRight(tip.X, tip.Y, Convert.ToInt32(x2))
          ElseIf (m_p1.X < m_p0.X) Then
            arrow = ArrowLeft(tip.X, tip.Y, Convert.ToInt32(x2))
          End If
        Case SplitMode.Horizontal
          If (m_p1.Y > m_p0.Y) Then
            arrow = ArrowDown(tip.X, tip.Y, Convert.ToInt32(y2))
          ElseIf (m_p1.Y < m_p0.Y) Then
            arrow = ArrowUp(tip.X, tip.Y, Convert.ToInt32(y2))
          End If
      End Select

      If (arrow IsNot Nothing) Then
        ' Clipping to the band shows only the part of the arrow that lies between the two dashed
        ' lines.
        canvas.Graphics.SetClip(region)
        canvas.Graphics.FillPath(brush, arrow)
        canvas.Graphics.ResetClip()
        arrow.Dispose()
        arrow = Nothing
      End If

      canvas.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
      If m_mode = SplitMode.Vertical Then
        canvas.Graphics.FillRectangle(brush, region)
        canvas.Graphics.DrawLine(pen, x1, y1, x1, y2)
        canvas.Graphics.DrawLine(pen, x2, y1, x2, y2)
      Else
        canvas.Graphics.FillRectangle(brush, region)
        canvas.Graphics.DrawLine(pen, x1, y1, x2, y1)
        canvas.Graphics.DrawLine(pen, x1, y2, x2, y2)
      End If
      canvas.Graphics.Transform = transform

      brush.Dispose()
      pen.Dispose()
    End Sub

    Private Sub DrawAltMessage(ByVal canvas As GH_Canvas)

      Const message As String = "Tap ALT to toggle separation direction"

      Dim transform As Drawing2D.Matrix = canvas.Graphics.Transform
      canvas.Graphics.ResetTransform()

      Dim bounds As Rectangle = canvas.ClientRectangle
      ' The strip is 20 pixels tall and starts 10 pixels below the client rectangle's top.
      bounds.Y += 10
      bounds.Height = 20

      Dim textw As Integer = GH_FontServer.StringWidth(message, GH_FontServer.StandardItalic)
      ' The strip shrinks to the text width plus 20: with a client width of 800 and text 200 wide,
      ' shrink is 290 and the capsule is 220 wide. Text wider than the client makes shrink
      ' negative and widens the strip.
      Dim shrink As Integer = (bounds.Width - textw) \ 2 - 10
      bounds.Inflate(-shrink, 0)

      Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(bounds, GH_Palette.White)
      capsule.Render(canvas.Graphics, False, False, False)
      capsule.Dispose()

      canvas.Graphics.DrawString(message, GH_FontServer.StandardItalic, Brushes.Black, bounds, GH_TextRenderingConstants.CenterCenter)

      canvas.Graphics.Transform = transform
    End Sub

    ''' <summary>
    ''' Outline of a right-pointing arrow. The tip sits at (tipx, basey) and the head is 2*ArrowSize
    ''' long and 4*ArrowSize tall. The shaft is 2*ArrowSize thick and starts at basex, but at least
    ''' 10 pixels behind the head. FillPath closes the open figure.
    ''' </summary>
    Private Function ArrowRight(ByVal basex As Integer, ByVal basey As Integer, ByVal tipx As Integer) As Drawing2D.GraphicsPath

      Dim tx As Integer = tipx
      Dim lx As Integer = tx - ArrowSize * 2
      ' With basex 100 and tipx 300, the head base lx is 250 and the shaft starts at 100. A short
      ' drag with basex 280 gives bx 240, keeping a 10-pixel shaft.
      Dim bx As Integer = Math.Min(basex, lx - 10)
      Dim ty As Integer = basey

      Dim y0 As Integer = ty - ArrowSize * 2
      Dim y1 As Integer = ty - ArrowSize
      Dim y2 As Integer = ty + ArrowSize
      Dim y3 As Integer = ty + ArrowSize * 2

      Dim arrow As New Drawing2D.GraphicsPath()
      arrow.AddLines(New Point() {New Point(tx, ty), _
                                  New Point(lx, y3), _
                                  New Point(lx, y2), _
                                  New Point(bx, y2), _
                                  New Point(bx, y1), _
                                  New Point(lx, y1), _
                                  New Point(lx, y0)})
      Return arrow

    End Function
    ''' <summary>
    ''' Mirror of ArrowRight: the head base lies 2*ArrowSize right of the tip, and the shaft end is
    ''' at least 10 pixels further right.
    ''' </summary>
    Private Function ArrowLeft(ByVal basex As Integer, ByVal basey As Integer, ByVal tipx As Integer) As Drawing2D.GraphicsPath

      Dim tx As Integer = tipx
      Dim lx As Integer = tx + ArrowSize * 2
      Dim bx As Integer = Math.Max(basex, lx + 10)
      Dim ty As Integer = basey

      Dim y0 As Integer = ty - ArrowSize * 2
      Dim y1 As Integer = ty - ArrowSize
      Dim y2 As Integer = ty + ArrowSize
      Dim y3 As Integer = ty + ArrowSize * 2

      Dim arrow As New Drawing2D.GraphicsPath()
      arrow.AddLines(New Point() {New Point(tx, ty), _
                                  New Point(lx, y3), _
                                  New Point(lx, y2), _
                                  New Point(bx, y2), _
                                  New Point(bx, y1), _
                                  New Point(lx, y1), _
                                  New Point(lx, y0)})
      Return arrow

    End Function
    ''' <summary>
    ''' Vertical form of the same outline: x0 to x3 are X values and the head lies below the tip.
    ''' </summary>
    Private Function ArrowUp(ByVal basex As Integer, ByVal basey As Integer, ByVal tipy As Integer) As Drawing2D.GraphicsPath

      Dim ty As Integer = tipy
      Dim uy As Integer = ty + ArrowSize * 2
      ' by is at least 10 pixels below the head base, so a short upward drag still shows a stub of
      ' shaft.
      Dim by As Integer = Math.Max(basey, uy + 10)
      Dim tx As Integer = basex

      Dim x0 As Integer = tx - ArrowSize * 2
      Dim x1 As Integer = tx - ArrowSize
      Dim x2 As Integer = tx + ArrowSize
      Dim x3 As Integer = tx + ArrowSize * 2

      Dim arrow As New Drawing2D.GraphicsPath()
      arrow.AddLines(New Point() {New Point(tx, ty), _
                                  New Point(x3, uy), _
                                  New Point(x2, uy), _
                                  New Point(x2, by), _
                                  New Point(x1, by), _
                                  New Point(x1, uy), _
                                  New Point(x0, uy)})
      Return arrow
    End Function
    ''' <summary>
    ''' Mirror of ArrowUp: the head base lies above a downward tip, and the shaft end is at least 10
    ''' pixels above the head base.
    ''' </summary>
    Private Function ArrowDown(ByVal basex As Integer, ByVal basey As Integer, ByVal tipy As Integer) As Drawing2D.GraphicsPath

      Dim ty As Integer = tipy
      Dim uy As Integer = ty - ArrowSize * 2
      Dim by As Integer = Math.Min(basey, uy - 10)
      Dim tx As Integer = basex

      Dim x0 As Integer = tx - ArrowSize * 2
      Dim x1 As Integer = tx - ArrowSize
      Dim x2 As Integer = tx + ArrowSize
      Dim x3 As Integer = tx + ArrowSize * 2

      Dim arrow As New Drawing2D.GraphicsPath()
      arrow.AddLines(New Point() {New Point(tx, ty), _
                                  New Point(x3, uy), _
                                  New Point(x2, uy), _
                                  New Point(x2, by), _
                                  New Point(x1, by), _
                                  New Point(x1, uy), _
                                  New Point(x0, uy)})
      Return arrow
    End Function

#End Region

  End Class

End Namespace
