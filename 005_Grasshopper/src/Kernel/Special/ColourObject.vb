' Shows an on-canvas colour picker and outputs the picked colour as a single Grasshopper colour
' value. GH_ColourPickerObject holds the colour and puts it into its data at path {0}.
' GH_ColourPickerAttributes owns a GH_ColourPickerBase widget. It sends canvas mouse events to the
' widget, draws the widget inside the object's capsule, and answers tooltip requests from the
' widget's sub-rectangles. When the widget reports a colour change, the attributes write the
' colour into the owner and expire its solution, so downstream components recompute. The owner
' saves the colour, and the attributes save the widget's colour space.
Imports System.Linq

Imports GH_IO.Serialization
Imports Grasshopper
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Types
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI.Base

Namespace Grasshopper.Kernel.Special

''' <summary>
''' Canvas attributes that place the picker widget inside a fixed-size box with an output grip but
''' no input grip.
''' </summary>
Public Class GH_ColourPickerAttributes
    Inherits GH_Attributes(Of GH_ColourPickerObject)

#Region "Constructor"
    ''' <summary>
    ''' Field initializers run after MyBase.New and before the rest of this body, so m_picker
    ''' already exists when the handler is attached. The 180 x 310 size is fixed here and never
    ''' changes afterwards.
    ''' </summary>
    Public Sub New(owner As GH_ColourPickerObject)
        MyBase.New(owner)
        Bounds = New RectangleF(0F, 0F, 180, 310)
        AddHandler m_picker.ColorChanged, AddressOf Me.PickerColourChanged
    End Sub

#End Region

#Region "Core Properties"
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
#End Region

#Region "Core Objects"
    ''' <summary>
    ''' The widget's Bounds are assigned only in Render, so mouse hit-testing and tooltips use the
    ''' layout from the last draw.
    ''' </summary>
    Private m_picker As New GH_ColourPickerBase
#End Region

#Region "Mouse reaction"
    ''' <summary>
    ''' The widget only takes part at zoom levels above 0.6; below that, every event falls through
    ''' to the default object behaviour such as selecting and dragging.
    ''' </summary>
    Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
        If sender.Viewport.Zoom > 0.6 Then
            If m_picker.MouseDoubleClick(e.WinFormsEventArgs, e.CanvasLocation, sender, sender.Viewport.XFormMatrix(GH_Viewport.GH_DisplayMatrix.CanvasToControl)) Then
                Return GH_ObjectResponse.Handled
            End If
        End If
        Return MyBase.RespondToMouseDoubleClick(sender, e)
    End Function

    ''' <summary>
    ''' A press the widget wants to track returns Capture, so later move and up events come back
    ''' here. A press it only treats as a click returns Handled.
    ''' </summary>
    Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
        If sender.Viewport.Zoom > 0.6 AndAlso e.Button = MouseButtons.Left Then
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

    ''' <summary>
    ''' Unlike the other handlers, release does not check the zoom, so the widget's Release path
    ''' runs at any zoom level.
    ''' </summary>
    Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
        If e.Button = MouseButtons.Left Then
            If m_picker.MouseUp(e.WinFormsEventArgs, e.CanvasLocation) Then
                Return GH_ObjectResponse.Release
            End If
        End If
        Return MyBase.RespondToMouseUp(sender, e)
    End Function

    Public Overrides Sub SetupTooltip(point As PointF, e As GH_TooltipDisplayEventArgs)
        ' Tooltip hit-tests use the widget's integer rectangles, so the float point is first
        ' converted to a Point. The checks run in order and the first match wins.
        Dim pt As Point = GH_Convert.ToPoint(point)

        If m_picker.ChannelBox0.Contains(pt) OrElse m_picker.ChannelBox1.Contains(pt) OrElse m_picker.ChannelBox2.Contains(pt) OrElse m_picker.ChannelBox3.Contains(pt) Then
            ' channel boxes
            e.Title = "Colour Channel"
            e.Text = "Drag to change the colour channel"
            e.Icon = My.Resources.Res_ObjectIcons.Obj_ColourPickerChannel_24x24

        ElseIf m_picker.SRCSpaceBox.Contains(pt) Then
            ' eye dropper
            e.Title = "Eye-Dropper"
            e.Text = "Click and drag to pick a colour of the screen"
            e.Icon = My.Resources.Res_GUI.Colour_Mode_SRC_20x20

        ElseIf m_picker.RGBSpaceBox.Contains(pt) Then
            ' RGB space box
            e.Title = "RGB Space"
            e.Text = "Click to pick colours in RGB space"
            e.Icon = My.Resources.Res_GUI.Colour_Mode_RGB_20x20

        ElseIf m_picker.HSVSpaceBox.Contains(pt) Then
            ' HSV space box
            e.Title = "HSV Space"
            e.Text = "Click to pick colours in HSV space"
            e.Icon = My.Resources.Res_GUI.Colour_Mode_HSV_20x20

        ElseIf m_picker.Cube.Slice.Contains(pt) Then
            ' slice (picker)
            e.Title = "Colour Slice"
            e.Text = "Click and drag to pick the colour on the slice"
            e.Icon = My.Resources.Res_ObjectIcons.Obj_ColourPickerTarget_24x24

        Else
            MyBase.SetupTooltip(point, e)
        End If
    End Sub

#End Region

#Region "Event handlers"
    ''' <summary>
    ''' Intermediate events arrive while a drag is still in progress and only update the output. A
    ''' final event also re-initialises the widget with the chosen colour in its current colour
    ''' space. Each event expires the owner with recompute, so the output follows the drag live.
    ''' </summary>
    Private Sub PickerColourChanged(sender As Object, e As GH_ColourPickerEventArgs)
        If Not e.Intermediate Then
            m_picker.SetupColourPicker(e.Colour, e.Colour, e.ColourPicker.ColourSpace)
        End If
        Owner.Colour = e.Colour
        Owner.ExpireSolution(True)
    End Sub
#End Region

#Region "Rendering"
    ''' <summary>
    ''' Draws only on the Objects channel. The capsule is drawn first, then a white panel inset 4
    ''' px, then the widget inset 2 px more, and finally a black border around the panel.
    ''' </summary>
    Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
        Select Case channel
            Case GH_CanvasChannel.Objects

                Dim chRectangle As Rectangle = GH_Convert.ToRectangle(Me.Bounds)
                Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(chRectangle, GH_Palette.Normal, 3, 6)
                capsule.AddOutputGrip(OutputGrip.Y)
                capsule.SetJaggedEdges(True, False)
                capsule.Render(graphics, Selected, Owner.Locked, False)
                capsule.Dispose()

                chRectangle.Inflate(-4, -4)
                graphics.FillRectangle(Brushes.White, chRectangle)

                ' At a fade value of 0 the widget is neither drawn nor re-laid out, leaving an
                ' empty white panel. Between 1 and 254 a white overlay with alpha 255 - fade is
                ' painted on top. For example, a fade of 100 gives alpha 155, which mostly washes
                ' the widget out.
                Dim zoomfadelow As Integer = GH_Canvas.ZoomFadeLow
                If zoomfadelow > 0 Then
                    Dim innerRec As Rectangle = chRectangle
                    innerRec.Inflate(-2, -2)
                    m_picker.Bounds = innerRec

                    m_picker.Render(graphics)

                    graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                    canvas.SetSmartTextRenderingHint()
                    If (zoomfadelow < 255) Then
                        Dim fadeBrush As New SolidBrush(Color.FromArgb(255 - zoomfadelow, Color.White))
                        graphics.FillRectangle(fadeBrush, chRectangle)
                        fadeBrush.Dispose()
                    End If

                End If

                Dim borderPen As Pen = Pens.Black
                graphics.DrawRectangle(borderPen, chRectangle)
        End Select
    End Sub

#End Region

#Region "(De)Serialization"
    ''' <summary>
    ''' Only the colour space is stored here. The colour itself is written by the owner under
    ''' "PickedColour".
    ''' </summary>
    Public Overrides Function Write(writer As GH_IWriter) As Boolean
        writer.SetInt32("ColourSpace", CInt(m_picker.ColourSpace))
        Return MyBase.Write(writer)
    End Function

    ''' <summary>
    ''' A stored 1 restores RGB mode, and 2 or any other value restores HSV. Both use whatever
    ''' Owner.Colour holds at this point. If the key is absent, the widget is left as it is.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
        Dim ColourSpace As Integer = Nothing
        If reader.TryGetInt32("ColourSpace", ColourSpace) Then
            Select Case ColourSpace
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

#End Region
End Class

''' <summary>
''' Input parameter whose value comes from the picker rather than from wires. Its data is rebuilt
''' from m_colour each solution.
''' </summary>
Public Class GH_ColourPickerObject
    Inherits GH_Param(Of GH_Colour)

#Region "Constructor"
    Public Sub New()
        MyBase.New(New GH_InstanceDescription("Colour Picker", "Colour", "Provides a colour picker object", "Params", "Input"))
    End Sub
#End Region

#Region "Properties"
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
            Return GH_Exposure.tertiary Or GH_Exposure.dropdown
        End Get
    End Property

    Public Overrides ReadOnly Property ComponentGuid As Guid
        Get
            Return New Guid("{339C0EE1-CF11-444f-8E10-65C9150EA755}")
        End Get
    End Property
#End Region

#Region "Instance data"
    ''' <summary>
    ''' Defaults to HotPink until a pick or a file read replaces it. Setting the property does not
    ''' expire the solution; the attributes do that after assigning it.
    ''' </summary>
    Private m_colour As Color = Color.HotPink
    Public Property Colour As Color
        Get
            Return m_colour
        End Get
        Set
            m_colour = Value
        End Set
    End Property
#End Region

#Region "(Data) Processing"
    ''' <summary>
    ''' Replaces any previous data with exactly one GH_Colour at path {0}, so the output is always a
    ''' single item.
    ''' </summary>
    Protected Overrides Sub CollectVolatileData_Custom()
        m_data.Clear()
        m_data.Append(New GH_Colour(m_colour), New Data.GH_Path(0))
    End Sub
#End Region

#Region "(De)Serialization"

    Public Overrides Function Write(writer As GH_IWriter) As Boolean
        writer.SetDrawingColor("PickedColour", Colour)
        Return MyBase.Write(writer)
    End Function
    ''' <summary>
    ''' Files without "PickedColour" keep the current colour, which is HotPink on a fresh object.
    ''' </summary>
    Public Overrides Function Read(reader As GH_IReader) As Boolean
        If reader.ItemExists("PickedColour") Then
            Colour = reader.GetDrawingColor("PickedColour")
        End If
        Return MyBase.Read(reader)
    End Function

#End Region
End Class

End Namespace
