' Shows a colour-picker widget on the canvas and outputs the picked colour as a single data item.
' The attributes host a GH_ColourPickerBase, pass left-button mouse events to it while the zoom is
' above 0.6, and listen for its ColorChanged event. Each change copies the colour into the owning
' parameter and expires the solution. The parameter then emits that colour at path {0} on the next
' solve. The colour itself is saved by the parameter and the picker's colour space by the
' attributes. On read, the picker is re-seeded from the owner's colour as it stands at that
' moment.
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel.Types

Namespace Grasshopper.Kernel.Special
    Public Class GH_ColourPickerAttributes
        Inherits GH_Attributes(Of GH_ColourPickerObject)

        ''' <summary>
        ''' Embedded picker widget that draws and hit-tests the controls. Render reassigns its
        ''' Bounds on each Objects pass, so mouse and tooltip hit tests use the layout from the last
        ''' draw.
        ''' </summary>
        Private m_picker As GH_ColourPickerBase
        Public Sub New(owner As GH_ColourPickerObject)
            MyBase.New(owner)
            m_picker = New GH_ColourPickerBase
            m_picker.Font = GH_FontServer.StandardAdjusted
            m_picker.SetUiScaling(1.0F)
            ' Fixed 180 by 310 canvas units. Render places the picker 6 units inside this on every
            ' side: 4 for the white panel plus 2 more.
            Me.Bounds = New RectangleF(0, 0, 180, 310)
            AddHandler m_picker.ColorChanged, AddressOf Me.PickerColourChanged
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
            ' Below zoom 0.6 the picker ignores input and the event falls through to the base
            ' behaviour. The canvas-to-control matrix is passed because the picker needs control
            ' coordinates for double clicks.
            If sender.Viewport.Zoom > 0.6 Then
                If m_picker.MouseDoubleClick(e.WinFormsEventArgs, e.CanvasLocation, sender, sender.Viewport.XFormMatrix(GH_Viewport.GH_DisplayMatrix.CanvasToControl)) Then Return GH_ObjectResponse.Handled
            End If

            Return MyBase.RespondToMouseDoubleClick(sender, e)
        End Function

        Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If sender.Viewport.Zoom > 0.6 AndAlso e.Button = MouseButtons.Left Then
                ' A press that starts a drag inside the picker captures the mouse. Only when no
                ' drag starts is it tried as a plain click, which is handled without capture.
                If m_picker.MouseDown(e.WinFormsEventArgs, e.CanvasLocation) Then Return GH_ObjectResponse.Capture
                If m_picker.MouseClick(e.WinFormsEventArgs, e.CanvasLocation) Then Return GH_ObjectResponse.Handled
            End If

            Return MyBase.RespondToMouseDown(sender, e)
        End Function
        Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If sender.Viewport.Zoom > 0.6 AndAlso e.Button = MouseButtons.Left Then
                If m_picker.MouseMove(e.WinFormsEventArgs, e.CanvasLocation) Then Return GH_ObjectResponse.Handled
            End If

            Return MyBase.RespondToMouseMove(sender, e)
        End Function
        Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            ' Unlike the other handlers, this one is not gated by zoom. A drag captured above 0.6
            ' is still released if the zoom changed meanwhile.
            If e.Button = MouseButtons.Left AndAlso m_picker.MouseUp(e.WinFormsEventArgs, e.CanvasLocation) Then Return GH_ObjectResponse.Release

            Return MyBase.RespondToMouseUp(sender, e)
        End Function

        Public Overrides Sub SetupTooltip(point As PointF, e As GH_TooltipDisplayEventArgs)

            ' The point is converted to integer canvas coordinates to match the picker's channel
            ' and mode boxes. The checks run in order and the first box that contains it decides
            ' the tooltip. Anywhere else gets the default tooltip.
            Dim pt = GH_Convert.ToPoint(point)
            If m_picker.ChannelBox0.Contains(pt) _
                OrElse m_picker.ChannelBox1.Contains(pt) _
                OrElse m_picker.ChannelBox2.Contains(pt) _
                OrElse m_picker.ChannelBox3.Contains(pt) Then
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

        ''' <summary>
        ''' Intermediate events fire during a drag and only push the colour through. A final event
        ''' also re-seeds the picker with the committed colour in its current space. Every event,
        ''' intermediate or not, sets the owner's colour and triggers a full recompute.
        ''' </summary>
        Private Sub PickerColourChanged(ByVal sender As Object, ByVal e As GH_ColourPickerEventArgs)
            If e.Intermediate = False Then
                m_picker.SetupColourPicker(e.Colour, e.Colour, e.ColourPicker.ColourSpace)
            End If
            Owner.Colour = e.Colour
            Owner.ExpireSolution(True)
        End Sub

        Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
            Select Case channel
                Case GH_CanvasChannel.Objects

                    ' Draws the object capsule with its output grip, then a white panel inset 4
                    ' units, which acts as the picker's background and border.
                    Dim rectangle_s As Rectangle = GH_Convert.ToRectangle(Bounds)
                    Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(rectangle_s, GH_Palette.Normal, 3, 6)
                    capsule.AddOutputGrip(Me.OutputGrip.Y)
                    capsule.SetJaggedEdges(True, False)
                    capsule.Render(graphics, Selected, Owner.Locked, False)
                    capsule.Dispose()
                    rectangle_s.Inflate(-4, -4)
                    graphics.FillRectangle(Brushes.White, rectangle_s)

                    ' A fade of 0 means the zoom is too low, so only the empty white panel and its
                    ' border are drawn. For example, a fade of 200 lays a white overlay of alpha
                    ' 55 over the picker, leaving it mostly visible. At 255 no overlay is drawn.
                    Dim zoom_Level_Fade As Integer = GH_Canvas.ZoomFadeLow
                    If zoom_Level_Fade > 0 Then
                        Dim rect_Picker As Rectangle = rectangle_s
                        rect_Picker.Inflate(-2, -2)
                        m_picker.Bounds = rect_Picker
                        ' Inverts the UI scaling so the picker's drawing matches canvas units
                        ' rather than scaled screen units.
                        m_picker.DisplayScale = 1.0F / Global_Proc.UiAdjust(1.0F)
                        m_picker.Render(graphics)

                        graphics.SmoothingMode = SmoothingMode.HighQuality
                        canvas.SetSmartTextRenderingHint()
                        If zoom_Level_Fade < 255 Then
                            Dim brush_White As SolidBrush = New SolidBrush(Color.FromArgb(255 - zoom_Level_Fade, Color.White))
                            graphics.FillRectangle(brush_White, rectangle_s)
                            brush_White.Dispose()
                        End If

                    End If
                    graphics.DrawRectangle(Pens.Black, rectangle_s)


            End Select
        End Sub

        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            ' Stores the enum as an integer, which Read maps back to a colour space.
            writer.SetInt32("ColourSpace", CInt(m_picker.ColourSpace))
            Return MyBase.Write(writer)
        End Function

        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' If the key is absent, the picker keeps its current setup. Any stored value other
            ' than RGB or HSV falls back to HSV. In each matched case the picker is re-seeded from
            ' Owner.Colour.
            Dim num As Integer = Nothing
            If reader.TryGetInt32("ColourSpace", num) Then
                Select Case num
                    Case GH_ColourSpace.RGB
                        m_picker.SetupColourPicker(Owner.Colour, Owner.Colour, GH_ColourSpace.RGB)
                    Case GH_ColourSpace.HSV
                        m_picker.SetupColourPicker(Owner.Colour, Owner.Colour, GH_ColourSpace.HSV)
                    Case Else
                        m_picker.SetupColourPicker(Owner.Colour, Owner.Colour, GH_ColourSpace.HSV)
                End Select
            End If
            Return MyBase.Read(reader)
        End Function

    End Class

    ''' <summary>
    ''' Parameter that holds one colour and outputs it. Its attributes update the colour through the
    ''' Colour property.
    ''' </summary>
    Public Class GH_ColourPickerObject
        Inherits GH_Param(Of GH_Colour)
        Public Sub New()
            MyBase.New(New GH_InstanceDescription("Colour Picker", "Colour", "Provides a colour picker object", "Params", "Input"))
        End Sub

        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_ColourPickerAttributes(Me)
        End Sub

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_ColourPicker_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.dropdown Or GH_Exposure.tertiary
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{339C0EE1-CF11-444f-8E10-65C9150EA755}")
            End Get
        End Property

        ''' <summary>
        ''' Colour output until the picker or a loaded file sets another.
        ''' </summary>
        Protected m_colour As Color = Color.HotPink
        Public Property Colour As Color
            Get
                Return m_colour
            End Get
            Set
                m_colour = Value
            End Set
        End Property

        ''' <summary>
        ''' Replaces any previous data, so the output always holds exactly one colour at path {0}.
        ''' </summary>
        Protected Overrides Sub CollectVolatileData_Custom()
            m_data.Clear()
            m_data.Append(New GH_Colour(m_colour), New Data.GH_Path(0))
        End Sub

        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            writer.SetDrawingColor("PickedColour", Me.Colour)
            Return MyBase.Write(writer)
        End Function

        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            ' A file without PickedColour leaves the current colour unchanged.
            If reader.ItemExists("PickedColour") Then Me.Colour = reader.GetDrawingColor("PickedColour")
            Return MyBase.Read(reader)
        End Function

    End Class

End Namespace
