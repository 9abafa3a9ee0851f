' Hosts an interactive colour picker inside a fixed-size canvas box and passes the picked colour
' to its owning parameter. The constructor creates the picker and subscribes to its ColorChanged
' event. The mouse handlers forward left-button input to the picker, but only above a zoom of 0.6,
' except for mouse-up. Each picker change writes Owner.Colour and expires the solution. Render
' lays the picker out inside the box on every frame and fades it to white as the canvas zooms out.
' The picker's colour space is saved with the attributes and restored from them.
Imports System
Imports System.Linq
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Special

  Public Class GH_ColourPickerAttributes
    Inherits GH_Attributes(Of GH_ColourPickerObject)

    ''' <summary>
    ''' Owned by these attributes. Its Bounds are assigned only in Render, so its hit boxes (used by
    ''' the mouse handlers and SetupTooltip) follow the most recent render.
    ''' </summary>
    Private m_picker As GH_ColourPickerBase

    Public Sub New(ByVal owner As GH_ColourPickerObject)
      MyBase.New(owner)

      m_picker = New GH_ColourPickerBase
      ' The box size is fixed. Render fits the picker inside this rectangle with a 6 pixel margin
      ' on each side.
      Bounds = New RectangleF(0.0!, 0.0!, 180, 310)

      ' This subscription is the only path from picker edits to Owner.Colour.
      AddHandler m_picker.ColorChanged, AddressOf PickerColourChanged
    End Sub

    ''' <summary>
    ''' With no input grip and an output grip only, the object acts as a pure source on the canvas.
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

#Region " Picker functionality "

    Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' At or below this zoom the picker ignores double-clicks and the event falls through to the
      ' base behaviour.
      If (sender.Viewport.Zoom > 0.6) Then
        If (m_picker.MouseDoubleClick(e.WinFormsEventArgs, e.CanvasLocation, sender, sender.Viewport.XFormMatrix(GH_Viewport.GH_DisplayMatrix.CanvasToControl))) Then
          Return GH_ObjectResponse.Handled
        End If
      End If
      Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function
    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (sender.Viewport.Zoom > 0.6) Then
        If (e.Button = MouseButtons.Left) Then
          If (m_picker.MouseDown(e.WinFormsEventArgs, e.CanvasLocation)) Then
            ' Capture makes the canvas send the following moves and the mouse-up to this object,
            ' until RespondToMouseUp returns Release.
            Return GH_ObjectResponse.Capture
          End If
          ' A click is offered to the picker only when MouseDown did not start a drag.
          If (m_picker.MouseClick(e.WinFormsEventArgs, e.CanvasLocation)) Then
            Return GH_ObjectResponse.Handled
          End If
        End If
      End If
      Return MyBase.RespondToMouseDown(sender, e)
    End Function
    Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If (sender.Viewport.Zoom > 0.6) Then
        If (e.Button = MouseButtons.Left) Then
          If (m_picker.MouseMove(e.WinFormsEventArgs, e.CanvasLocation)) Then
            Return GH_ObjectResponse.Handled
          End If
        End If
      End If
      Return MyBase.RespondToMouseMove(sender, e)
    End Function
    Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' There is no zoom test here, so the release reaches the picker at any zoom.
      If (e.Button = MouseButtons.Left) Then
        If (m_picker.MouseUp(e.WinFormsEventArgs, e.CanvasLocation)) Then
          Return GH_ObjectResponse.Release
        End If
      End If
      Return MyBase.RespondToMouseUp(sender, e)
    End Function

    Public Overrides Sub SetupTooltip(ByVal point As PointF, ByVal e As GH_TooltipDisplayEventArgs)
      ' The picker's boxes are integer rectangles placed during Render, so the canvas point is
      ' converted before hit-testing. The channel boxes are tested first and therefore win
      ' wherever they overlap later regions.
      Dim mouse As Point = GH_Convert.ToPoint(point)

      If (m_picker.ChannelBox0.Contains(mouse) OrElse _
      m_picker.ChannelBox1.Contains(mouse) OrElse _
      m_picker.ChannelBox2.Contains(mouse) OrElse _
      m_picker.ChannelBox3.Contains(mouse)) Then

        e.Title = "色彩通道"
        e.Text = "拖动以更改色彩通道"
        e.Icon = My.Resources.Res_ObjectIcons.Obj_ColourPickerChannel_24x24

      ElseIf (m_picker.SRCSpaceBox.Contains(mouse)) Then

        e.Title = "滴管"
        e.Text = "单击并拖动以获取屏幕上的色彩"
        e.Icon = My.Resources.Res_GUI.Colour_Mode_SRC_20x20

      ElseIf (m_picker.RGBSpaceBox.Contains(mouse)) Then

        e.Title = "RGB空间"
        e.Text = "单击以选择RGB空间中的色彩"
        e.Icon = My.Resources.Res_GUI.Colour_Mode_RGB_20x20

      ElseIf (m_picker.HSVSpaceBox.Contains(mouse)) Then

        e.Title = "HSV空间"
        e.Text = "单击以选择HSV空间中的色彩"
        e.Icon = My.Resources.Res_GUI.Colour_Mode_HSV_20x20

      ElseIf (m_picker.Cube.Slice.Contains(mouse)) Then

        e.Title = "色彩切片"
        e.Text = "单击并拖动以选择切片上的色彩"
        e.Icon = My.Resources.Res_ObjectIcons.Obj_ColourPickerTarget_24x24

      Else
        MyBase.SetupTooltip(point, e)
      End If
    End Sub

    Private Sub PickerColourChanged(ByVal sender As Object, ByVal e As GH_ColourPickerEventArgs)
      ' Intermediate events, such as those fired mid-drag, skip picker setup and only update the
      ' owner. A final event rebuilds the picker around the settled colour while keeping its
      ' current colour space.
      If Not e.Intermediate Then m_picker.SetupColourPicker(e.Colour, e.Colour, e.ColourPicker.ColourSpace)

      ' Every event, intermediate or not, recomputes the solution, so downstream components follow
      ' a drag live.
      Owner.Colour = e.Colour
      Owner.ExpireSolution(True)
    End Sub

#End Region

#Region " Rendering "

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Objects

          ' Only the Objects channel draws anything. The capsule supplies the standard outline,
          ' the selection and locked states, and an output grip at OutputGrip.Y.
          Dim rec As Rectangle = GH_Convert.ToRectangle(Bounds)
          Dim cap As GH_Capsule = GH_Capsule.CreateCapsule(rec, GH_Palette.Normal, 3, 6)
          cap.AddOutputGrip(OutputGrip.Y)
          cap.SetJaggedEdges(True, False)
          cap.Render(graphics, Selected, Owner.Locked, False)
          ' The capsule is disposed straight after drawing because it is rebuilt every frame.
          cap.Dispose()
          cap = Nothing

          ' The white panel is inset 4 pixels, and the picker is inset a further 2 pixels within
          ' it.
          rec.Inflate(-4, -4)
          graphics.FillRectangle(Brushes.White, rec)
          ' When ZoomFadeLow is 0 the picker is not drawn and its Bounds stay at the last visible
          ' layout.
          Dim px As Integer = GH_Canvas.ZoomFadeLow

          If (px > 0) Then
            Dim p_rec As Rectangle = rec
            p_rec.Inflate(-2, -2)
            ' Bounds are reassigned before each Render call, so the picker always draws and
            ' hit-tests inside the current box.
            m_picker.Bounds = p_rec
            m_picker.Render(graphics)

            graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            canvas.SetSmartTextRenderingHint()

            ' The white overlay's alpha is 255 - px. For example, px = 55 gives alpha 200, which
            ' hides most of the picker as the view zooms out.
            If (px < 255) Then
              Dim ibrush As New SolidBrush(Color.FromArgb(255 - px, Color.White))
              graphics.FillRectangle(ibrush, rec)
              ibrush.Dispose()
            End If
          End If
          ' The panel border is drawn at every zoom, including when the picker itself is skipped.
          graphics.DrawRectangle(Pens.Black, rec)

        Case Else
      End Select
    End Sub

#End Region

#Region " Serialisation "

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' The colour space is stored as an integer. Read maps only 1 and 2 back to specific spaces.
      writer.SetInt32("ColourSpace", m_picker.ColourSpace)

      Return MyBase.Write(writer)
    End Function
    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim cSpace As Integer = Nothing

      ' If the key is missing, the picker is left as constructed. Otherwise 1 selects RGB, and 2
      ' or any other value selects HSV, both seeded with whatever Owner.Colour holds when this
      ' runs.
      If reader.TryGetInt32("ColourSpace", cSpace) Then
        Select Case cSpace
          Case 1 : m_picker.SetupColourPicker(Owner.Colour, Owner.Colour, GH_ColourSpace.RGB)
          Case 2 : m_picker.SetupColourPicker(Owner.Colour, Owner.Colour, GH_ColourSpace.HSV)
          Case Else : m_picker.SetupColourPicker(Owner.Colour, Owner.Colour, GH_ColourSpace.HSV)
        End Select
      End If

      Return MyBase.Read(reader)
    End Function

#End Region

  End Class

End Namespace
