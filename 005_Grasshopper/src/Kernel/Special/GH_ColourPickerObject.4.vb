' Shows an interactive colour picker on the canvas and publishes the picked colour as a
' single-item output. GH_ColourPickerObject holds the colour and emits it when the solution runs.
' GH_ColourPickerAttributes draws a GH_ColourPickerBase inside the object's capsule and passes
' left-button mouse events to it when the canvas is zoomed in. When the picker raises
' ColorChanged, the handler writes the new colour into the owner and expires the solution, which
' re-collects the output. The owner saves the colour and the attributes save the picker's colour
' space, so each side restores its own part.
Imports System

Imports System.Drawing

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special

    ''' <summary>
    ''' Canvas attributes that host the picker control, route mouse input to it and forward its
    ''' colour changes to the owning parameter.
    ''' </summary>
    Public Class GH_ColourPickerAttributes
        Inherits GH_Attributes(Of Special.GH_ColourPickerObject)

        ''' <summary>
        ''' One picker per attributes instance; its Bounds are re-assigned on every render, so hit
        ''' testing uses the rectangle from the most recent draw.
        ''' </summary>
        Private m_picker As New GH_ColourPickerBase

        Public Sub New(ByVal owner As GH_ColourPickerObject)
            MyBase.New(owner)

            ' With this 180x310 size, Render's two insets give a 172x302 white panel and a 168x298
            ' picker.
            Me.Bounds = New RectangleF(0, 0, 180, 310)

            AddHandler m_picker.ColorChanged, AddressOf Me.PickerColourChanged
        End Sub

        Public Overrides ReadOnly Property HasInputGrip() As Boolean
            Get
                ' No input grip and an output grip: the object is a pure source whose only data is
                ' the picked colour.
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property HasOutputGrip() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function RespondToMouseDoubleClick(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

            ' Below 0.6 zoom the picker ignores the click and the base class handles it, so a
            ' zoomed-out object behaves like any other.
            If sender.Viewport.Zoom > 0.6 Then
                If (m_picker.MouseDoubleClick(e.WinFormsEventArgs, e.CanvasLocation, sender, sender.Viewport.XFormMatrix(Grasshopper.GUI.Canvas.GH_Viewport.GH_DisplayMatrix.CanvasToControl))) Then
                    Return GH_ObjectResponse.Handled
                End If
            End If

            Return MyBase.RespondToMouseDoubleClick(sender, e)
        End Function
        Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

            If (sender.Viewport.Zoom > 0.6) Then
                If (e.Button = Windows.Forms.MouseButtons.Left) Then
                    ' MouseDown claiming the event starts a drag, so the canvas captures the mouse
                    ' and sends the following moves and the release here; otherwise a plain click
                    ' may still be consumed.
                    If (m_picker.MouseDown(e.WinFormsEventArgs, e.CanvasLocation)) Then
                        Return GH_ObjectResponse.Capture
                    ElseIf (m_picker.MouseClick(e.WinFormsEventArgs, e.CanvasLocation)) Then
                        Return GH_ObjectResponse.Handled
                    End If
                End If
            End If

            Return MyBase.RespondToMouseDown(sender, e)

        End Function
        Public Overrides Function RespondToMouseMove(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

            If (sender.Viewport.Zoom > 0.6) Then
                If (e.Button = Windows.Forms.MouseButtons.Left) Then
                    ' Only left-button drags above the zoom threshold are passed on; other moves
                    ' fall through to the base behaviour.
                    If (m_picker.MouseMove(e.WinFormsEventArgs, e.CanvasLocation)) Then
                        Return GH_ObjectResponse.Handled
                    End If
                End If
            End If

            Return MyBase.RespondToMouseMove(sender, e)

        End Function
        Public Overrides Function RespondToMouseUp(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse

            ' Unlike the other handlers this one has no zoom check, so the picker is always
            ' offered the release of a drag it captured, even if the zoom changed during the drag.
            If (e.Button = Windows.Forms.MouseButtons.Left) Then
                If (m_picker.MouseUp(e.WinFormsEventArgs, e.CanvasLocation)) Then
                    Return GH_ObjectResponse.Release
                End If
            End If

            Return MyBase.RespondToMouseUp(sender, e)

        End Function

        ''' <summary>
        ''' Chooses the tooltip from where the cursor is inside the picker.
        ''' </summary>
        Public Overrides Sub SetupTooltip(ByVal point As System.Drawing.PointF, ByVal e As Grasshopper.GUI.GH_TooltipDisplayEventArgs)

            Dim pp As Point = GH_Convert.ToPoint(point)

            ' The four channel boxes are tested first and win over every other region; only
            ' outside them are the eye-dropper, RGB, HSV and slice boxes tried in that order, and
            ' anything else gets the default tooltip.
            If Not m_picker.ChannelBox0.Contains(pp) AndAlso Not m_picker.ChannelBox1.Contains(pp) AndAlso Not m_picker.ChannelBox2.Contains(pp) AndAlso Not m_picker.ChannelBox3.Contains(pp) Then
                If (m_picker.SRCSpaceBox.Contains(pp)) Then
                    e.Title = "Eye-Dropper"
                    e.Text = "Click and drag to pick a colour of the screen"
                    e.Icon = My.Resources.Res_GUI.Colour_Mode_SRC_20x20
                    Exit Sub
                ElseIf (m_picker.RGBSpaceBox.Contains(pp)) Then
                    e.Title = "RGB Space"
                    e.Text = "Click to pick colours in RGB space"
                    e.Icon = My.Resources.Res_GUI.Colour_Mode_RGB_20x20
                    Exit Sub
                ElseIf (m_picker.HSVSpaceBox.Contains(pp)) Then
                    e.Title = "HSV Space"
                    e.Text = "Click to pick colours in HSV space"
                    e.Icon = My.Resources.Res_GUI.Colour_Mode_HSV_20x20
                    Exit Sub
                ElseIf (m_picker.Cube.Slice.Contains(pp)) Then
                    e.Title = "Colour Slice"
                    e.Text = "Click and drag to pick the colour on the slice"
                    e.Icon = My.Resources.Res_ObjectIcons.Obj_ColourPickerTarget_24x24
                    Exit Sub
                Else
                    MyBase.SetupTooltip(point, e)
                    Exit Sub
                End If
            End If

            e.Title = "Colour Channel"
            e.Text = "Drag to change the colour channel"
            e.Icon = My.Resources.Res_ObjectIcons.Obj_ColourPickerChannel_24x24

        End Sub

        ''' <summary>
        ''' Receives every colour change from the picker, including the intermediate ones raised
        ''' during a drag.
        ''' </summary>
        Private Sub PickerColourChanged(ByVal sender As Object, ByVal e As Grasshopper.GUI.Base.GH_ColourPickerEventArgs)

            ' Only a finished change re-initialises the picker, using the final colour and the
            ' colour space that is currently active, so an ongoing drag isn't reset partway
            ' through.
            If (Not e.Intermediate) Then
                m_picker.SetupColourPicker(e.Colour, e.Colour, e.ColourPicker.ColourSpace)
            End If

            ' Runs for intermediate changes too, so the downstream solution recomputes
            ' continuously while the user drags.
            Owner.Colour = e.Colour
            Owner.ExpireSolution(True)

        End Sub

        ''' <summary>
        ''' Draws only on the Objects channel: the capsule with its output grip, then a white panel,
        ''' then the picker faded by zoom.
        ''' </summary>
        Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
            Select Case (channel)
                Case GH_CanvasChannel.Objects
                    Dim CapsuleBounds As Rectangle = GH_Convert.ToRectangle(Me.Bounds)
                    Dim Capsule As GH_Capsule = Grasshopper.GUI.Canvas.GH_Capsule.CreateCapsule(CapsuleBounds, GH_Palette.Normal, 3, 6)
                    Capsule.AddOutputGrip(Me.OutputGrip.Y)
                    Capsule.SetJaggedEdges(True, False)
                    Capsule.Render(graphics, Me.Selected, Owner.Locked, False)
                    Capsule.Dispose()

                    ' Shrinks the capsule rectangle by 4 on each side for the white panel; the
                    ' picker is inset 2 more so a white margin stays around it.
                    CapsuleBounds.Inflate(-4, -4)
                    graphics.FillRectangle(Brushes.White, CapsuleBounds)

                    ' Zoom fade level: at 0 the picker isn't drawn (and its Bounds aren't
                    ' updated); at 255 it's fully visible.
                    Dim a As Integer = GH_Canvas.ZoomFadeLow
                    If (a > 0) Then
                        Dim PickerBounds As Rectangle = CapsuleBounds
                        PickerBounds.Inflate(-2, -2)
                        m_picker.Bounds = PickerBounds

                        m_picker.Render(graphics)

                        graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                        canvas.SetSmartTextRenderingHint()

                        ' Partial fade is done by covering the picker with white of alpha 255 - a;
                        ' for example, a = 200 gives an overlay of alpha 55.
                        If (a < 255) Then
                            Dim White As New SolidBrush(Color.FromArgb(255 - a, Color.White))
                            graphics.FillRectangle(White, CapsuleBounds)
                            White.Dispose()
                        End If
                    End If

                    graphics.DrawRectangle(Pens.Black, CapsuleBounds)

            End Select
        End Sub

        ''' <summary>
        ''' Stores the picker's colour space as an integer next to the base attribute data.
        ''' </summary>
        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean

            writer.SetInt32("ColourSpace", CInt(m_picker.ColourSpace))

            Return MyBase.Write(writer)

        End Function
        ''' <summary>
        ''' Restores the picker with the owner's current Colour, so the owner's stored colour has to
        ''' be read before this call for the picker to show it.
        ''' </summary>
        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean

            Dim cs As Integer
            If (reader.TryGetInt32("ColourSpace", cs)) Then
                ' The stored value 1 selects RGB; 0 and any other value select HSV.
                Select Case cs
                    Case 0
                        m_picker.SetupColourPicker(Owner.Colour, Owner.Colour, Grasshopper.GUI.Base.GH_ColourSpace.HSV)
                    Case 1
                        m_picker.SetupColourPicker(Owner.Colour, Owner.Colour, Grasshopper.GUI.Base.GH_ColourSpace.RGB)
                    Case Else
                        m_picker.SetupColourPicker(Owner.Colour, Owner.Colour, Grasshopper.GUI.Base.GH_ColourSpace.HSV)
                End Select
            End If

            Return MyBase.Read(reader)

        End Function

    End Class

    ''' <summary>
    ''' Parameter that holds one colour and outputs it as its only data item; changes arrive through
    ''' its attributes.
    ''' </summary>
    Public Class GH_ColourPickerObject
        Inherits GH_Param(Of Grasshopper.Kernel.Types.GH_Colour)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Colour Picker", "Colour", "Provides a colour picker object", "Params", "Input"))
        End Sub

        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_ColourPickerAttributes(Me)
        End Sub

        Protected Overrides ReadOnly Property Icon() As System.Drawing.Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_ColourPicker_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure() As Grasshopper.Kernel.GH_Exposure
            Get
                Return GH_Exposure.tertiary Or GH_Exposure.dropdown
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid() As System.Guid
            Get
                Return New System.Guid("{339C0EE1-CF11-444f-8E10-65C9150EA755}")
            End Get
        End Property

        ''' <summary>
        ''' The setter only stores the value; the caller has to expire the solution for the output
        ''' to change, as PickerColourChanged does.
        ''' </summary>
        Public Property Colour() As Color
            Get
                Return m_colour
            End Get
            Set(ByVal value As Color)
                m_colour = value
            End Set
        End Property
        ''' <summary>
        ''' Default colour of a new picker, kept by files that have no stored colour.
        ''' </summary>
        Private m_colour As Color = Color.HotPink

        ''' <summary>
        ''' Replaces whatever data was present with exactly one GH_Colour at path {0}, so the output
        ''' is a single item on each solution.
        ''' </summary>
        Protected Overrides Sub CollectVolatileData_Custom()

            m_data.Clear()
            m_data.Append(New Grasshopper.Kernel.Types.GH_Colour(m_colour), New Grasshopper.Kernel.Data.GH_Path(0))

        End Sub

        Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean

            writer.SetDrawingColor("PickedColour", Colour)
            Return MyBase.Write(writer)

        End Function
        ''' <summary>
        ''' The colour is only overwritten when the key exists; otherwise the current value stays.
        ''' </summary>
        Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean

            If (reader.ItemExists("PickedColour")) Then
                Colour = reader.GetDrawingColor("PickedColour")
            End If
            Return MyBase.Read(reader)

        End Function

    End Class

End Namespace
