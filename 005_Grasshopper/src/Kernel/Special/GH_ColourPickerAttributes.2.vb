' Draws and drives an embedded GH_ColourPickerBase inside a fixed-size canvas capsule that has an
' output grip but no input grip. Canvas mouse events reach the picker only above a zoom of 0.6,
' except the release, which is forwarded at any zoom. The picker's ColorChanged event writes the
' new colour into the owning GH_ColourPickerObject and expires its solution. The picker's colour
' space is saved as an integer. On read, the picker is re-initialised from the owner's current
' colour in that space.
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas

Namespace Grasshopper.Kernel.Special
  Public Class GH_ColourPickerAttributes
    Inherits GH_Attributes(Of GH_ColourPickerObject)

    ''' <summary>
    ''' The picker is owned by these attributes; its Bounds and DisplayScale are reset on every
    ''' render, so its layout follows the attribute bounds.
    ''' </summary>
    Private m_picker As GH_ColourPickerBase

    Public Sub New(ByVal owner As GH_ColourPickerObject)
      MyBase.New(owner)

      m_picker = New GH_ColourPickerBase()
      m_picker.Font = GH_FontServer.StandardAdjusted
      m_picker.SetUiScaling(1.0F)

      ' Fixed 180x310 footprint; Render shrinks it inward by 4 and then by 2 pixels per side,
      ' leaving 168x298 for the picker.
      Bounds = New RectangleF(0, 0, 180, 310)

      ' Every picker change, intermediate ones included, is pushed into Owner.Colour through this
      ' handler.
      AddHandler m_picker.ColorChanged, AddressOf PickerColourChanged
    End Sub

    Public Overrides ReadOnly Property HasInputGrip As Boolean
      Get
        Return False
      End Get
    End Property

    Public Overrides ReadOnly Property HasOutputGrip As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' At zoom 0.6 or below the picker is skipped and the base double-click behaviour applies.
      If sender.Viewport.Zoom > 0.6 AndAlso m_picker.MouseDoubleClick(e.WinFormsEventArgs, e.CanvasLocation, sender, sender.Viewport.XFormMatrix(GH_Viewport.GH_DisplayMatrix.CanvasToControl)) Then
        Return GH_ObjectResponse.Handled
      Else
        Return MyBase.RespondToMouseDoubleClick(sender, e)
      End If
    End Function

    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If sender.Viewport.Zoom > 0.6 AndAlso e.Button = MouseButtons.Left Then
        ' A press the picker claims for dragging returns Capture, so the following moves and the
        ' release come here; a press it treats only as a click is Handled without capture.
        If m_picker.MouseDown(e.WinFormsEventArgs, e.CanvasLocation) Then
          Return GH_ObjectResponse.Capture
        ElseIf m_picker.MouseClick(e.WinFormsEventArgs, e.CanvasLocation) Then
          Return GH_ObjectResponse.Handled
        End If
      End If

      Return MyBase.RespondToMouseDown(sender, e)
    End Function

    Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      If sender.Viewport.Zoom > 0.6 AndAlso e.Button = MouseButtons.Left Then
        If m_picker.MouseMove(e.WinFormsEventArgs, e.CanvasLocation) Then
          Return GH_ObjectResponse.Handled
        End If
      End If

      Return MyBase.RespondToMouseMove(sender, e)
    End Function

    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
      ' Unlike the other handlers there is no zoom check, so a left release always reaches the
      ' picker, and Release ends a capture begun in RespondToMouseDown.
      If e.Button = MouseButtons.Left Then
        If m_picker.MouseUp(e.WinFormsEventArgs, e.CanvasLocation) Then
          Return GH_ObjectResponse.Release
        End If
      End If

      Return MyBase.RespondToMouseUp(sender, e)
    End Function

    Public Overrides Sub SetupTooltip(point As PointF, e As GH_TooltipDisplayEventArgs)
      Dim pt As Point = GH_Convert.ToPoint(point)

      ' The tests run in order, so a point inside several boxes gets the first match: channel
      ' boxes before the mode buttons, and the slice last.
      If m_picker.ChannelBox0.Contains(pt) OrElse m_picker.ChannelBox1.Contains(pt) OrElse m_picker.ChannelBox2.Contains(pt) OrElse m_picker.ChannelBox3.Contains(pt) Then
        e.Title = "Colour Channel"
        e.Text = "Drag to change the colour channel"
        e.Icon = My.Resources.Res_ObjectIcons.Obj_ColourPickerChannel_24x24
      ElseIf m_picker.SRCSpaceBox.Contains(pt) Then
        e.Title = "Eye-Dropper"
        e.Text = "Click and drag to pick a colour of the screen"
        e.Icon = My.Resources.Res_GUI.Colour_Mode_SRC_20x20
      ElseIf m_picker.RGBSpaceBox.Contains(pt) Then
        e.Title = "RGB Space"
        e.Text = "Click to pick colours in RGB space"
        e.Icon = My.Resources.Res_GUI.Colour_Mode_RGB_20x20
      ElseIf m_picker.HSVSpaceBox.Contains(pt) Then
        e.Title = "HSV Space"
        e.Text = "Click to pick colours in HSV space"
        e.Icon = My.Resources.Res_GUI.Colour_Mode_HSV_20x20
      ElseIf m_picker.Cube.Slice.Contains(pt) Then
        e.Title = "Colour Slice"
        e.Text = "Click and drag to pick the colour on the slice"
        e.Icon = My.Resources.Res_ObjectIcons.Obj_ColourPickerTarget_24x24
      Else
        MyBase.SetupTooltip(point, e)
      End If
    End Sub

    Private Sub PickerColourChanged(sender As Object, e As GH_ColourPickerEventArgs)
      ' Intermediate events only update the owner; a final event also re-initialises the picker
      ' from the chosen colour in its current colour space.
      If Not e.Intermediate Then
        m_picker.SetupColourPicker(e.Colour, e.Colour, e.ColourPicker.ColourSpace)
      End If

      Owner.Colour = e.Colour
      ' The solution is expired for intermediate changes too, so downstream objects recompute on
      ' each one.
      Owner.ExpireSolution(True)
    End Sub

    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
      Select Case channel
        Case GH_CanvasChannel.Objects
          Dim bnd As Rectangle = GH_Convert.ToRectangle(Bounds)
          Dim gcap As GH_Capsule = GH_Capsule.CreateCapsule(bnd, GH_Palette.Normal, 3, 6)
          gcap.AddOutputGrip(OutputGrip.Y)
          gcap.SetJaggedEdges(True, False)
          gcap.Render(graphics, Selected, Owner.Locked, False)
          gcap.Dispose()

          ' White background inset 4 pixels inside the capsule.
          bnd.Inflate(-4, -4)
          graphics.FillRectangle(Brushes.White, bnd)

          ' ZoomFadeLow serves as an opacity from 0 to 255: at 0 the picker is not drawn at all,
          ' and at 255 it is fully visible.
          Dim high As Integer = GH_Canvas.ZoomFadeLow

          If high > 0 Then
            Dim half As Rectangle = bnd
            half.Inflate(-2, -2)

            m_picker.Bounds = half
            ' Set to the inverse of the UI scale; if UiAdjust(1.0F) returns 2, the display scale
            ' is 0.5.
            m_picker.DisplayScale = 1.0F / UiAdjust(1.0F)
            m_picker.Render(graphics)

            graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            canvas.SetSmartTextRenderingHint()

            ' For a partial fade, a white overlay with alpha 255 - high washes the picker out; for
            ' example, high 200 gives alpha 55.
            If high < 255 Then
              Dim brush As SolidBrush = New SolidBrush(Color.FromArgb(255 - high, Color.White))
              graphics.FillRectangle(brush, bnd)
              brush.Dispose()
            End If
          End If

          graphics.DrawRectangle(Pens.Black, bnd)
      End Select
    End Sub

    Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
      ' Stored as the enum's integer value; Read maps it back.
      writer.SetInt32("ColourSpace", CInt(m_picker.ColourSpace))

      Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
      Dim cs As Integer

      ' Without the key, the picker is not re-initialised here.
      If reader.TryGetInt32("ColourSpace", cs) Then
        ' 1 selects RGB; 2 and every other value select HSV.
        Select Case cs
          Case 1
            m_picker.SetupColourPicker(Owner.Colour, Owner.Colour, GH_ColourSpace.RGB)
          Case 2
            m_picker.SetupColourPicker(Owner.Colour, Owner.Colour, GH_ColourSpace.HSV)
          Case Else
            m_picker.SetupColourPicker(Owner.Colour, Owner.Colour, GH_ColourSpace.HSV)
        End Select
      End If

      Return MyBase.Read(reader)
    End Function
  End Class

End Namespace
