' Canvas attributes for the colour wheel: they lay out a 200-unit square round the pivot, draw the
' wheel and turn left-button drags into grip edits on the owner's state. Render stores a
' radius-100 circle at the pivot as the state's Wheel, and the pick tests measure against that
' circle, so picking uses the wheel as it was last drawn. A drag runs BeginGripDrag on mouse down,
' ContinueGripDrag on each move and EndGripDrag on mouse up, with the canvas capturing the mouse
' in between.
Imports System.Drawing
Imports System.Windows.Forms

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Special
  Public Class GH_ColourWheelAttributes
    Inherits GH_Attributes(Of GH_ColourWheel)

#Region "Constructors"
    Public Sub New(ByVal owner As GH_ColourWheel)
      MyBase.New(owner)
      ' Undo is armed only when a grip drag starts.
      m_recordUndo = False

      Me.Pivot = New Point(0, 0)
      Me.Bounds = New Rectangle(-100, -100, 200, 200)
    End Sub
#End Region

#Region "Properties"
    Protected Overrides Sub Layout()
      MyBase.Layout()

      Me.Pivot = GH_Convert.ToPoint(Pivot)
      ' The 200 by 200 bounds match the radius-100 circle drawn in Render, centred on the pivot
      ' after it is snapped to a whole point.
      Bounds = New RectangleF(Pivot.X - 100, Pivot.Y - 100, 200, 200)
    End Sub
    Public Overrides ReadOnly Property AllowMessageBalloon() As Boolean
      Get
        Return False
      End Get
    End Property
#End Region

#Region "Mouse Handling"
    Private m_recordUndo As Boolean
    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button = Windows.Forms.MouseButtons.Left Then
        ' Only a left press that the state accepts as a grip drag captures the mouse; other
        ' presses go to the base handling.
        If Owner.State.BeginGripDrag(e.CanvasLocation) Then
          m_recordUndo = True
          Return GH_ObjectResponse.Capture
        End If
      End If
      Return MyBase.RespondToMouseDown(sender, e)
    End Function
    Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If Owner.State.Dragging Then
        If m_recordUndo Then
          ' Undo is recorded on the first move, not on mouse down, so a click with no movement
          ' leaves no undo entry.
          m_recordUndo = False : Owner.RecordUndoEvent("更改色轮")
        End If

        If Owner.State.ContinueGripDrag(e.CanvasLocation) Then
          ' The solution is expired only when ContinueGripDrag reports a change.
          Owner.ExpireSolution(True) : Return GH_ObjectResponse.Handled
        End If
      End If
      Return MyBase.RespondToMouseMove(sender, e)
    End Function
    Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If Owner.State.Dragging Then
        ' Ending the drag releases the mouse capture taken on mouse down.
        Owner.State.EndGripDrag() : Return GH_ObjectResponse.Release
      End If
      Return MyBase.RespondToMouseUp(sender, e)
    End Function
#End Region

#Region "Pick"
    Public Overrides Function IsPickRegion(point As PointF) As Boolean
      ' A cheap bounds test rejects far points before the distance check.
      If Not Bounds.Contains(point) Then Return False

      With Owner.State.Wheel
        Dim distance As Double = .Center.DistanceTo(New Rhino.Geometry.Point3d(point.X, point.Y, 0.0))
        ' Picking allows 2 units beyond the rim. Example: pivot (50,30), point (140,120) lies
        ' inside the bounds but 127 from the centre, so it is not picked.
        Return distance < Owner.State.Wheel.Radius + 2.0
      End With
    End Function
    Public Overrides Function IsPickRegion(box As RectangleF, method As GH_PickBox) As Boolean
      Select Case method
        Case GH_PickBox.Window
          Return MyBase.IsPickRegion(box, method)
        Case GH_PickBox.Crossing
          With Owner.State.Wheel
            ' Crossing selection hits when the box point nearest the centre lies within radius
            ' plus 2.
            Dim pt As PointF = GH_GraphicsUtil.BoxClosestPoint(New PointF(CSng(.Center.X), CSng(.Center.Y)), box)
            Return .Center.DistanceTo(New Rhino.Geometry.Point3d(pt.X, pt.Y, 0.0)) < (.Radius + 2.0)
          End With
        Case Else : Return False
      End Select
    End Function
#End Region

#Region "Tooltip"
    Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)
      e.Title = "色轮"
      e.Text = Owner.Description
      e.Description = "色轮被输入一个整数以决定在单个调色板中生成多少种色彩。"

      e.Icon = Owner.Icon_24x24
    End Sub
#End Region

#Region "Render"
    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Wires
          RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)
        Case GH_CanvasChannel.Objects
          ' Off-screen wheels skip the grips and the wheel.
          If canvas.Viewport.IsVisible(Me.Bounds, 0) = False Then Return

          GH_CapsuleRenderEngine.RenderInputGrip(graphics, canvas.Viewport.Zoom, Me.InputGrip, True)
          GH_CapsuleRenderEngine.RenderOutputGrip(graphics, canvas.Viewport.Zoom, Me.OutputGrip, True)

          Dim wheel As New Rhino.Geometry.Circle(New Rhino.Geometry.Point3d(Me.Pivot.X, Me.Pivot.Y, 0.0), 100.0)
          ' Storing the circle here keeps the state's Wheel in step with the pivot after each
          ' move.
          Owner.State.Wheel = wheel
          Owner.State.RenderWheel(graphics, GH_Canvas.ZoomFadeMedium / 255.0, Me.Selected)
      End Select
    End Sub
#End Region

  End Class
End Namespace
