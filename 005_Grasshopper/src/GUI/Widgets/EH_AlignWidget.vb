' Canvas widget that appears when two or more objects in the active definition are selected. It
' draws a dashed frame around their screen-space bounds, with small icon buttons for aligning and
' distributing placed along the frame's edges. Render rebuilds the button list on every frame, and
' RespondToMouseDown hit-tests that list and calls the definition's AlignObjects. A click
' therefore only reaches buttons laid out by the most recent render.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Text
Imports System.Linq
Imports System.Xml.Serialization
Imports Grasshopper.Kernel
Imports Grasshopper.Plugin
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Alignment

Namespace Grasshopper.GUI.Widgets
  Public Class EH_AlignWidget
    Inherits EH_CanvasWidget

    Protected Partial Class EH_AlignWidgetButton
      ''' <summary>
      ''' Screen rectangle in control coordinates. It is compared with ControlLocation and drawn
      ''' after the canvas transform has been reset.
      ''' </summary>
      Public m_rec As Rectangle = Rectangle.Empty
      ''' <summary>
      ''' A button carries either an align mode or a distribute mode. The other field stays None,
      ''' and Render uses that to choose the icon.
      ''' </summary>
      Public m_align As EH_Align = EH_Align.None
      Public m_distribute As EH_Distribute = EH_Distribute.None

      Public Sub New()
        MyBase.New()
      End Sub
      Public Sub New(ByVal rec As Rectangle, ByVal align As EH_Align)
        MyBase.New()

        m_rec = rec
        m_align = align
      End Sub
      Public Sub New(ByVal rec As Rectangle, ByVal distribute As EH_Distribute)
        MyBase.New()

        m_rec = rec
        m_distribute = distribute
      End Sub

      ''' <summary>
      ''' Builds the button from an anchor point and a radius through the three-argument
      ''' constructor, then marks it as an alignment button.
      ''' </summary>
      Public Sub New(ByVal anchor_x As Integer, ByVal anchor_y As Integer, ByVal radius As Integer, ByVal align As EH_Align)
        Me.New(anchor_x, anchor_y, radius)

        m_align = align
      End Sub
      Public Sub New(ByVal anchor_x As Integer, ByVal anchor_y As Integer, ByVal radius As Integer, ByVal distribute As EH_Distribute)
        Me.New(anchor_x, anchor_y, radius)

        m_distribute = distribute
      End Sub

    End Class

    Public Sub New()
      MyBase.New()

    End Sub

    Public Overrides ReadOnly Property Name() As String
      Get
        Return "Align"
      End Get
    End Property
    Public Overrides ReadOnly Property Description() As String
      Get
        Return("Align controls for selected objects")
      End Get
    End Property

    Protected m_buttons As New List(Of EH_AlignWidgetButton)
    ''' <summary>
    ''' The first button whose rectangle contains the click wins. If there is no active definition,
    ''' the click is ignored even when a button was hit. After aligning, the canvas is regenerated
    ''' so the moved objects and the new buttons are redrawn.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(ByVal sender As EH_Canvas, ByVal e As EH_CanvasMouseEvent) As EH_ObjectResponse
      For Each btn As EH_AlignWidgetButton In m_buttons
        If btn.m_rec.Contains(e.ControlLocation) = True Then
          Dim page As EH_Definition = EH_InstanceServer.ActiveDefinition
          If page Is Nothing Then
            Return EH_ObjectResponse.Ignore
          End If

          page.AlignObjects(btn.m_align, btn.m_distribute)
          EH_InstanceServer.RegenCanvas()

          Return EH_ObjectResponse.HandledButNoCaptureRequired
        End If
      Next
      Return EH_ObjectResponse.Ignore
    End Function
    ''' <summary>
    ''' Returns False for every point.
    ''' </summary>
    Public Overrides Function Contains(ByVal Pt As System.Drawing.PointF) As Boolean
      Return (False)
    End Function
    Public Overrides Sub Render(ByVal Canvas As Canvas.EH_Canvas)
      ' Clearing the list before any early exit ensures that a hidden widget, a missing definition
      ' or too small a selection leaves no clickable buttons from an earlier frame.
      m_buttons.Clear()
      If Me.m_Visible = False Then Exit Sub
      If Me.m_Owner Is Nothing Then Exit Sub
      If EH_InstanceServer.DefinitionServer Is Nothing Then Exit Sub
      Dim page As EH_Definition = EH_InstanceServer.ActiveDefinition
      If page Is Nothing Then Exit Sub

      'Compute the bounding box of all selected objects.
      Dim selBox As RectangleF = RectangleF.Empty
      ' The first selected box starts the union, so the Empty rectangle at the origin never
      ' stretches the bounds.
      Dim selCount As Integer = 0
      For i As Integer = 0 To page.ObjectCount - 1
        If page.Objects(i).Attributes.Selected Then
          selCount += 1
          If selCount = 1 Then
            selBox = page.Objects(i).Attributes.BoundingBox
          Else
            selBox = RectangleF.Union(selBox, page.Objects(i).Attributes.BoundingBox)
          End If
        End If
      Next

      'Nothing to align if fewer than two objects are selected
      If selCount < 2 Then Exit Sub
      ' Canvas-space bounds are projected to control pixels, rounded to integers and grown by 12
      ' on every side. For example, (100,50,200,80) becomes (88,38,224,104).
      selBox = Canvas.Viewport.ProjectRectangle(selBox)
      Dim box As Rectangle = EH_Convert.ToRectangle(selBox)
      box.Inflate(4 + 8, 4 + 8)

      ' The top and bottom button rows appear only when the projected selection is wider than 11
      ' pixels. The side rows appear only when it is taller than 11 pixels. Button centres are
      ' spaced 12 pixels apart.
      Dim mainArea As Integer = 11
      Dim radius As Integer = 5
      Dim distance As Integer = 12


      'Add the buttons of the widget
      If selBox.Width > 1 * mainArea Then
        Dim anchor_x As Integer = 0
        Dim anchor_y As Integer = 0

        'X1
        anchor_x = System.Convert.ToInt32(box.X + 0.5 * box.Width)
        anchor_y = box.Y
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x - distance, anchor_y, radius, EH_Align.Left))
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x, anchor_y, radius, EH_Align.Vertical))
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x + distance, anchor_y, radius, EH_Align.Right))
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x, anchor_y - distance, radius, EH_Distribute.Vertical))
        'X2
        anchor_y = box.Bottom
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x - distance, anchor_y, radius, EH_Align.Left))
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x, anchor_y, radius, EH_Align.Vertical))
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x + distance, anchor_y, radius, EH_Align.Right))
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x, anchor_y + distance, radius, EH_Distribute.Vertical))
      End If

      If selBox.Height > 1 * mainArea Then
        Dim anchor_x As Integer = 0
        Dim anchor_y As Integer = 0

        'Y1
        anchor_x = box.X
        anchor_y = System.Convert.ToInt32(box.Y + 0.5 * box.Height)
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x, anchor_y - distance, radius, EH_Align.Top))
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x, anchor_y, radius, EH_Align.Horizontal))
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x, anchor_y + distance, radius, EH_Align.Bottom))
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x - distance, anchor_y, radius, EH_Distribute.Horizontal))
        'Y2
        anchor_x = box.Right
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x, anchor_y - distance, radius, EH_Align.Top))
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x, anchor_y, radius, EH_Align.Horizontal))
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x, anchor_y + distance, radius, EH_Align.Bottom))
        m_buttons.Add(New EH_AlignWidgetButton(anchor_x + distance, anchor_y, radius, EH_Distribute.Horizontal))
      End If


      ' The canvas transform is saved and cleared so the frame and icons are drawn in control
      ' pixels. It is put back after drawing.
      Dim TR As Drawing2D.Matrix = Canvas.Graphics.Transform
      Canvas.Graphics.ResetTransform()

      Dim pen As Pen = New Pen(Color.FromArgb(100, Color.Black), 1.0F)
      pen.DashPattern = New Single() {2, 2}
      ' Turning off smoothing keeps the 1-pixel dashed frame crisp, and nearest-neighbour
      ' interpolation keeps the small icons sharp when they are scaled into their rectangles.
      Canvas.Graphics.SmoothingMode = Drawing2D.SmoothingMode.None
      Canvas.Graphics.DrawRectangle(pen, box)
      pen.Dispose()
      pen = Nothing
      Canvas.Graphics.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
      For Each b As EH_AlignWidgetButton In m_buttons
        Select Case b.m_align
          Case EH_Align.Left : Canvas.Graphics.DrawImage(My.Resources.Align_Left_widget, b.m_rec)
          Case EH_Align.Top : Canvas.Graphics.DrawImage(My.Resources.Align_Top_widget, b.m_rec)
          Case EH_Align.Right : Canvas.Graphics.DrawImage(My.Resources.Align_Right_widget, b.m_rec)
          Case EH_Align.Bottom : Canvas.Graphics.DrawImage(My.Resources.Align_Bottom_widget, b.m_rec)
          Case EH_Align.Horizontal : Canvas.Graphics.DrawImage(My.Resources.Align_Horizontal_widget, b.m_rec)
          Case EH_Align.Vertical : Canvas.Graphics.DrawImage(My.Resources.Align_Vertical_widget, b.m_rec)
          ' Buttons with no align mode are distribute buttons, so their icon is chosen from
          ' m_distribute instead.
          Case EH_Align.None
            Select Case b.m_distribute
              Case EH_Distribute.Vertical : Canvas.Graphics.DrawImage(My.Resources.Distribute_Vertical_widget, b.m_rec)
              Case EH_Distribute.Horizontal : Canvas.Graphics.DrawImage(My.Resources.Distribute_Horizontal_widget, b.m_rec)
            End Select
        End Select
      Next
      Canvas.Graphics.Transform = TR
      TR.Dispose()
    End Sub

  End Class
End Namespace
