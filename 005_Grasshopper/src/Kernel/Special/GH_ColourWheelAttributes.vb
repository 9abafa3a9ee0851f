' Draws and handles the canvas interaction for a colour wheel object as a 200-unit circle centred
' on its pivot. Mouse presses, moves and releases go to the owner's state object as a grip-drag
' sequence. One undo record is made per drag, and the solution expires whenever a move changes the
' state. Each visible render stores the wheel circle in the owner's state, and the pick-region
' tests read that stored circle.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Special

  Public Class GH_ColourWheelAttributes
    Inherits GH_Attributes(Of GH_ColourWheel)

    Public Sub New(owner As GH_ColourWheel)
      MyBase.New(owner)
      Pivot = New Point(0, 0)
      Bounds = New Rectangle(-100, -100, 200, 200)
    End Sub
    Protected Overrides Sub Layout()
      MyBase.Layout()

      ' The pivot is snapped to an integer point and the bounds become a 200 by 200 square centred
      ' on it. For example, a pivot of (50, 30) gives bounds from (-50, -70) with size 200.
      Pivot = GH_Convert.ToPoint(Pivot)
      Bounds = New RectangleF(Pivot.X - 100, Pivot.Y - 100, 200, 200)
    End Sub

    Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
      Get
        Return False
      End Get
    End Property

    ''' <summary>
    ''' Set on a grip-drag start and cleared on the first move. A press without motion records no
    ''' undo, and a drag records exactly one, taken before the first change.
    ''' </summary>
    Private m_recordUndo As Boolean = False
    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If e.Button = System.Windows.Forms.MouseButtons.Left Then
        If Owner.State.BeginGripDrag(e.CanvasLocation) Then
          m_recordUndo = True
          Return GH_ObjectResponse.Capture
        End If
      End If
      Return MyBase.RespondToMouseDown(sender, e)
    End Function
    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If Owner.State.Dragging Then
        If m_recordUndo Then
          m_recordUndo = False
          Owner.RecordUndoEvent("Wheel Change")
        End If
        ' Expires only when the drag step reports a change, so moves that change nothing trigger
        ' no recompute.
        If Owner.State.ContinueGripDrag(e.CanvasLocation) Then
          Owner.ExpireSolution(True)
          Return GH_ObjectResponse.Handled
        End If
      End If
      Return MyBase.RespondToMouseMove(sender, e)
    End Function
    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Ends any active drag on any button release.
      If Owner.State.Dragging Then
        Owner.State.EndGripDrag()
        Return GH_ObjectResponse.Release
      End If
      Return MyBase.RespondToMouseUp(sender, e)
    End Function

    Public Overrides Function IsPickRegion(point As PointF) As Boolean
      ' A quick reject on the square bounds, then a distance test against the stored circle with a
      ' 2-unit tolerance.
      If Not Bounds.Contains(point) Then Return False

      Dim c As Circle = Owner.State.Wheel
      Return c.Center.DistanceTo(New Point3d(point.X, point.Y, 0)) < c.Radius + 2
    End Function

    Public Overrides Function IsPickRegion(box As RectangleF, method As GH_PickBox) As Boolean
      Select Case (method)
        Case GH_PickBox.Window : Return MyBase.IsPickRegion(box, method)
        ' Crossing selection hits when the box point closest to the wheel centre lies within
        ' radius plus 2. Window selection uses the base rule, and any other method never hits.
        Case GH_PickBox.Crossing
          Dim c As Circle = Owner.State.Wheel
          Dim ptBoxClosest As PointF = GH_GraphicsUtil.BoxClosestPoint(New PointF(CSng(c.Center.X), CSng(c.Center.Y)), box)
          Return c.Center.DistanceTo(New Point3d(ptBoxClosest.X, ptBoxClosest.Y, 0)) < c.Radius + 2
      End Select
      Return False
    End Function

    Public Overrides Sub SetupTooltip(point As PointF, e As GH_TooltipDisplayEventArgs)
      e.Title = "Colour Wheel"
      e.Text = Owner.Description
      e.Description = "The input for the Colour Wheel consists of an integer indicating how many colours to generate in a single palette."
      e.Icon = Owner.Icon_24x24
    End Sub

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      Select Case (channel)
        Case GH_CanvasChannel.Wires : RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)
        Case GH_CanvasChannel.Objects
          If canvas.Viewport.IsVisible(Bounds, 0) Then
            GH_CapsuleRenderEngine.RenderInputGrip(graphics, canvas.Viewport.Zoom, InputGrip, True)
            GH_CapsuleRenderEngine.RenderOutputGrip(graphics, canvas.Viewport.Zoom, OutputGrip, True)

            ' The circle is rebuilt from the pivot only while the object is visible. Pick tests
            ' use whichever circle the last such render stored.
            Dim wheel As Rhino.Geometry.Circle = New Circle(New Point3d(Pivot.X, Pivot.Y, 0), 100)
            Owner.State.Wheel = wheel

            ' Converts the 0 to 255 fade level into a 0 to 1 factor for the wheel drawing.
            Dim wheelFade As Double = GH_Canvas.ZoomFadeMedium / 255.0
            Owner.State.RenderWheel(graphics, wheelFade, Me.Selected)
          End If
      End Select
    End Sub
  End Class
End Namespace
