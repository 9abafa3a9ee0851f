' Two input parameters that supply colours from on-canvas controls. The picker parameter's
' attributes host a colour picker widget. Mouse events go to the widget only while the canvas zoom
' is above 0.6. The widget's ColorChanged event copies the colour into the owner and expires the
' solution, and the owner then emits that colour as a single item. The wheel parameter keeps a
' shared wheel state. Its attributes drag the state's grips, recording one undo per drag, and
' rebuild the wheel circle in Render, which hit-testing reads later. Incoming integers are turned
' into palettes by the state. Both types persist their settings through GH_IWriter/GH_IReader.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports GH_IO.Serialization
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Rhino.Geometry

Namespace Grasshopper.Kernel.Special
    ''' <summary>
    ''' Canvas attributes that draw and drive a colour picker widget inside a fixed 180 by 310
    ''' capsule, and forward the widget's edits to the owning parameter.
    ''' </summary>
    Public Class GH_ColourPickerAttributes
        Inherits GH_Attributes(Of GH_ColourPickerObject)
        ''' <summary>
        ''' Builds the widget with the standard font and a UI scaling of 1. The widget's own Bounds
        ''' are assigned during Render, not here.
        ''' </summary>
        Public Sub New(ByVal owner As GH_ColourPickerObject)
            MyBase.New(owner)
            m_picker = New GH_ColourPickerBase()
            m_picker.Font = GH_FontServer.StandardAdjusted
            m_picker.SetUiScaling(1.0F)

            Bounds = New RectangleF(0, 0, 180, 310)
            ' This subscription is the only route by which widget edits reach Owner.Colour.
            AddHandler m_picker.ColorChanged, AddressOf PickerColourChanged
        End Sub

        ''' <summary>
        ''' There is no input grip because the value comes only from the widget. The output grip
        ''' carries the picked colour.
        ''' </summary>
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

        ''' <summary>
        ''' Double-clicks are offered to the widget only above zoom 0.6, together with the
        ''' canvas-to-control matrix. Otherwise, or when the widget declines, the base attributes
        ''' handle them.
        ''' </summary>
        Public Overrides Function RespondToMouseDoubleClick(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If sender.Viewport.Zoom > 0.6 AndAlso m_picker.MouseDoubleClick(e.WinFormsEventArgs, e.CanvasLocation, sender, sender.Viewport.XFormMatrix(GH_Viewport.GH_DisplayMatrix.CanvasToControl)) Then
                Return GH_ObjectResponse.Handled
            End If

            Return MyBase.RespondToMouseDoubleClick(sender, e)
        End Function

        ''' <summary>
        ''' Only left presses above zoom 0.6 reach the widget. A press the widget claims returns
        ''' Capture, so later move and up events come here until RespondToMouseUp returns Release. A
        ''' press it treats as a plain click is Handled without capture.
        ''' </summary>
        Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If sender.Viewport.Zoom > 0.6 AndAlso e.Button = MouseButtons.Left Then
                If m_picker.MouseDown(e.WinFormsEventArgs, e.CanvasLocation) Then
                    Return GH_ObjectResponse.Capture
                End If

                If m_picker.MouseClick(e.WinFormsEventArgs, e.CanvasLocation) Then Return GH_ObjectResponse.Handled
            End If

            Return MyBase.RespondToMouseDown(sender, e)
        End Function

        Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            ' Moves are forwarded only while the left button is held, so hover movement falls
            ' through to the base attributes.
            If sender.Viewport.Zoom > 0.6 AndAlso e.Button = MouseButtons.Left AndAlso m_picker.MouseMove(e.WinFormsEventArgs, e.CanvasLocation) Then Return GH_ObjectResponse.Handled
            Return MyBase.RespondToMouseMove(sender, e)
        End Function

        Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            ' Release is not gated on zoom, so a captured drag can end even if the zoom changed in
            ' between.
            If e.Button = MouseButtons.Left AndAlso m_picker.MouseUp(e.WinFormsEventArgs, e.CanvasLocation) Then Return GH_ObjectResponse.Release
            Return MyBase.RespondToMouseUp(sender, e)
        End Function

        ''' <summary>
        ''' The point is converted to an integer Point before hit-testing. Regions are tried in a
        ''' fixed order (the four channel boxes, eyedropper, RGB, HSV, then the slice), and the
        ''' first match wins. Points outside all of them get the default tooltip.
        ''' </summary>
        Public Overrides Sub SetupTooltip(point As PointF, e As GH_TooltipDisplayEventArgs)
            Dim pt = GH_Convert.ToPoint(point)

            If m_picker.ChannelBox0.Contains(pt) OrElse m_picker.ChannelBox1.Contains(pt) OrElse m_picker.ChannelBox2.Contains(pt) OrElse m_picker.ChannelBox3.Contains(pt) Then
                e.Title = "色彩通道"
                e.Text = "拖动以更改色彩通道"
                e.Icon = My.Resources.Res_ObjectIcons.Obj_ColourPickerChannel_24x24
            ElseIf m_picker.SRCSpaceBox.Contains(pt) Then
                e.Title = "滴管"
                e.Text = "单击并拖动以获取屏幕上的色彩"
                e.Icon = My.Resources.Res_GUI.Colour_Mode_SRC_20x20
            ElseIf m_picker.RGBSpaceBox.Contains(pt) Then
                e.Title = "RGB空间"
                e.Text = "单击以挑选RGB空间中的色彩"
                e.Icon = My.Resources.Res_GUI.Colour_Mode_RGB_20x20
            ElseIf m_picker.HSVSpaceBox.Contains(pt) Then
                e.Title = "HSV空间"
                e.Text = "单击以挑选HSV空间中的色彩"
                e.Icon = My.Resources.Res_GUI.Colour_Mode_HSV_20x20
            ElseIf m_picker.Cube.Slice.Contains(pt) Then
                e.Title = "色彩切片"
                e.Text = "单击并拖动以挑选切片上的色彩"
                e.Icon = My.Resources.Res_ObjectIcons.Obj_ColourPickerTarget_24x24
            Else
                MyBase.SetupTooltip(point, e)
            End If
        End Sub

        ''' <summary>
        ''' Intermediate events, raised during a drag, only update the owner. A final event also
        ''' re-seeds the widget with the colour, passed as both colour arguments, and with its
        ''' current colour space. Every event expires the solution, so downstream output follows a
        ''' drag live.
        ''' </summary>
        Private Sub PickerColourChanged(sender As Object, e As GH_ColourPickerEventArgs)
            If Not e.Intermediate Then
                m_picker.SetupColourPicker(e.Colour, e.Colour, e.ColourPicker.ColourSpace)
            End If

            Owner.Colour = e.Colour
            Owner.ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' The single widget instance. It owns the colour space that Write persists, and its Bounds
        ''' are refreshed on every render.
        ''' </summary>
        Private ReadOnly m_picker As GH_ColourPickerBase

        ''' <summary>
        ''' Draws only in the Objects channel. The capsule is drawn first, then an interior inset by
        ''' 4 px is filled white. The widget is drawn 2 px further in, and only while ZoomFadeLow is
        ''' above 0.
        ''' </summary>
        Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
            Select Case channel
                Case GH_CanvasChannel.Objects
                    Dim capsuleBox = GH_Convert.ToRectangle(Bounds)
                    Dim capsule As GH_Capsule = GH_Capsule.CreateCapsule(capsuleBox, GH_Palette.Normal, 3, 6)
                    capsule.AddOutputGrip(OutputGrip.Y)
                    capsule.SetJaggedEdges(True, False)
                    capsule.Render(graphics, Selected, Owner.Locked, False)
                    capsule.Dispose()
                    capsuleBox.Inflate(-4, -4)

                    graphics.FillRectangle(Brushes.White, capsuleBox)
                    Dim fade = GH_Canvas.ZoomFadeLow

                    If fade > 0 Then
                        Dim pickerBox = capsuleBox
                        pickerBox.Inflate(-2, -2)
                        ' Because the widget's bounds are set here, the mouse handlers hit-test
                        ' against the layout of the last rendered frame.
                        m_picker.Bounds = pickerBox
                        ' This cancels the global UI adjustment. For example, if UiAdjust(1.0)
                        ' returned 1.25, the display scale would be 0.8.
                        m_picker.DisplayScale = 1.0F / Global_Proc.UiAdjust(1.0F)
                        m_picker.Render(graphics)

                        graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
                        canvas.SetSmartTextRenderingHint()

                        ' For a partial fade, a white veil with alpha 255 - fade covers the
                        ' widget. With fade 200, the veil alpha is 55, so the picker stays mostly
                        ' visible and disappears as the zoom drops.
                        If fade < 255 Then
                            Dim veil = New SolidBrush(Color.FromArgb(255 - fade, Color.White))
                            graphics.FillRectangle(veil, capsuleBox)
                            veil.Dispose()
                        End If
                    End If

                    ' The border is drawn last and at every zoom level, so it is never covered by
                    ' the veil.
                    graphics.DrawRectangle(Pens.Black, capsuleBox)
            End Select
        End Sub

        ''' <summary>
        ''' Stores only the widget's colour space as an integer. The colour itself is written by the
        ''' owner under "PickedColour".
        ''' </summary>
        Public Overrides Function Write(writer As GH_IWriter) As Boolean
            writer.SetInt32("ColourSpace", CInt(m_picker.ColourSpace))
            Return MyBase.Write(writer)
        End Function

        ''' <summary>
        ''' A stored value of 1 selects RGB, and every other value selects HSV. The widget is seeded
        ''' with whatever Owner.Colour holds when this runs. If the key is absent, the widget is
        ''' left untouched.
        ''' </summary>
        Public Overrides Function Read(reader As GH_IReader) As Boolean
            Dim colourSpace As Integer
            If reader.TryGetInt32("ColourSpace", colourSpace) Then
                Select Case colourSpace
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

    ''' <summary>
    ''' Parameter whose data is one colour chosen on the canvas. It starts as hot pink.
    ''' </summary>
    Public Class GH_ColourPickerObject
        Inherits GH_Param(Of GH_Colour)

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("色彩挑选器", "Colour", "提供一个色彩挑选器对象", "Params", "Input"))
            m_colour = Color.HotPink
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
                Return GH_Exposure.tertiary Or GH_Exposure.dropdown
            End Get
        End Property

        Public Overrides ReadOnly Property ComponentGuid As Guid
            Get
                Return New Guid("{339C0EE1-CF11-444f-8E10-65C9150EA755}")
            End Get
        End Property

        ''' <summary>
        ''' A plain store. Setting it does not expire the solution, so callers such as
        ''' PickerColourChanged expire it themselves.
        ''' </summary>
        Public Property Colour As Color
            Get
                Return m_colour
            End Get
            Set(value As Color)
                m_colour = value
            End Set
        End Property

        Private m_colour As Color

        ''' <summary>
        ''' Replaces all data with exactly one GH_Colour at path {0}, built from the current colour.
        ''' No sources are consulted.
        ''' </summary>
        Protected Overrides Sub CollectVolatileData_Custom()
            m_data.Clear()
            m_data.Append(New GH_Colour(m_colour), New GH_Path(0))
        End Sub

        ''' <summary>
        ''' The colour is written under "PickedColour". Read overwrites it only when that key
        ''' exists, so a file without it keeps the current colour.
        ''' </summary>
        Public Overrides Function Write(writer As GH_IO.Serialization.GH_IWriter) As Boolean
            writer.SetDrawingColor("PickedColour", Colour)
            Return MyBase.Write(writer)
        End Function

        Public Overrides Function Read(reader As GH_IO.Serialization.GH_IReader) As Boolean
            If reader.ItemExists("PickedColour") Then Colour = reader.GetDrawingColor("PickedColour")
            Return MyBase.Read(reader)
        End Function
    End Class

    ''' <summary>
    ''' Attributes for the colour wheel: a 200 by 200 square centred on the pivot. Hit-testing is
    ''' based on the circle that Render stores in the owner's state.
    ''' </summary>
    Public Class GH_ColourWheelAttributes
        Inherits GH_Attributes(Of GH_ColourWheel)

        ''' <summary>
        ''' The pivot starts at the origin with bounds of -100..100 on both axes. The undo flag
        ''' stays off until a grip press.
        ''' </summary>
        Public Sub New(ByVal owner As GH_ColourWheel)
            MyBase.New(owner)
            m_recordUndo = False
            Pivot = PointF.Empty
            Bounds = New Rectangle(-100, -100, 200, 200)
        End Sub


        ''' <summary>
        ''' The pivot is converted to an integer Point, and the bounds are recentred on it. This
        ''' keeps the square, and the radius-100 circle drawn in Render, aligned to whole canvas
        ''' units.
        ''' </summary>
        Protected Overrides Sub Layout()
            MyBase.Layout()
            Pivot = GH_Convert.ToPoint(Pivot)
            Bounds = New RectangleF(Pivot.X - 100, Pivot.Y - 100, 200, 200)
        End Sub


        Public Overrides ReadOnly Property AllowMessageBalloon As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' A left press that the state accepts as a grip starts a drag and arms the undo flag, then
        ''' captures the mouse. No undo is recorded yet, so a press without movement leaves the undo
        ''' history unchanged.
        ''' </summary>
        Public Overrides Function RespondToMouseDown(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If e.Button = MouseButtons.Left AndAlso Owner.State.BeginGripDrag(e.CanvasLocation) Then
                m_recordUndo = True
                Return GH_ObjectResponse.Capture
            End If

            Return MyBase.RespondToMouseDown(sender, e)
        End Function

        ''' <summary>
        ''' The first move of a drag records the undo before ContinueGripDrag changes anything, so
        ''' undo restores the grips as they were before the drag. The solution is expired only when
        ''' the state reports that the drag changed something.
        ''' </summary>
        Public Overrides Function RespondToMouseMove(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If Owner.State.Dragging Then
                If m_recordUndo Then
                    m_recordUndo = False
                    Owner.RecordUndoEvent("更改色轮")
                End If

                If Owner.State.ContinueGripDrag(e.CanvasLocation) Then
                    Owner.ExpireSolution(True)
                    Return GH_ObjectResponse.Handled
                End If
            End If

            Return MyBase.RespondToMouseMove(sender, e)
        End Function

        ''' <summary>
        ''' Any button release during a drag ends it and releases the capture taken in
        ''' RespondToMouseDown.
        ''' </summary>
        Public Overrides Function RespondToMouseUp(sender As GH_Canvas, e As GH_CanvasMouseEvent) As GH_ObjectResponse
            If Owner.State.Dragging Then
                Owner.State.EndGripDrag()
                Return GH_ObjectResponse.Release
            End If

            Return MyBase.RespondToMouseUp(sender, e)
        End Function

        ''' <summary>
        ''' Armed by each grip press and consumed by the first move of that drag, which limits each
        ''' drag to one undo record.
        ''' </summary>
        Private m_recordUndo As Boolean

        ''' <summary>
        ''' A point picks the wheel when it lies inside the bounds and within the radius plus 2 of
        ''' the centre. With radius 100, a point 101.5 from the centre picks and a point 102 away
        ''' does not. Centre and radius come from the Wheel last assigned in Render.
        ''' </summary>
        Public Overrides Function IsPickRegion(point As PointF) As Boolean
            If Not Bounds.Contains(point) Then Return False
            Dim target_point = New Point3d(point.X, point.Y, 0)
            Dim tolerance = 2.0
            Return Owner.State.Wheel.Center.DistanceTo(target_point) < Owner.State.Wheel.Radius + tolerance
        End Function

        ''' <summary>
        ''' Window selection uses the base bounds test. Crossing selection takes the box point
        ''' closest to the wheel centre and accepts it within the radius plus 2, which amounts to a
        ''' box-circle overlap test. Any other pick method never selects.
        ''' </summary>
        Public Overrides Function IsPickRegion(box As RectangleF, method As GH_PickBox) As Boolean
            Select Case method
                Case GH_PickBox.Window
                    Return MyBase.IsPickRegion(box, method)
                Case GH_PickBox.Crossing
                    Dim wheel = Owner.State.Wheel
                    Dim target_point = GH_GraphicsUtil.BoxClosestPoint(New PointF(Convert.ToSingle(wheel.Center.X), Convert.ToSingle(wheel.Center.Y)), box)
                    Dim target_rhino_point = New Point3d(target_point.X, target_point.Y, 0)
                    Dim tolerance As Double = 2.0
                    Return wheel.Center.DistanceTo(target_rhino_point) < wheel.Radius + tolerance
                Case Else
                    Return False
            End Select
        End Function

        Public Overrides Sub SetupTooltip(point As PointF, e As GH_TooltipDisplayEventArgs)
            e.Title = "色轮"
            e.Text = Owner.Description
            e.Description = "色轮被输入一个整数以决定在单个调色板中生成多少种色彩."
            e.Icon = Owner.Icon_24x24
        End Sub

        ''' <summary>
        ''' The Wires channel draws incoming wires only. In the Objects channel, a visible wheel
        ''' draws its grips and then rebuilds the radius-100 circle at the pivot, storing it in the
        ''' state, so hit tests and drags depend on the last rendered frame. ZoomFadeMedium / 255
        ''' gives an opacity between 0 and 1.
        ''' </summary>
        Protected Overrides Sub Render(canvas As GH_Canvas, graphics As Graphics, channel As GH_CanvasChannel)
            Select Case channel
                Case GH_CanvasChannel.Wires
                    RenderIncomingWires(canvas.Painter, Owner.Sources, Owner.WireDisplay)
                Case GH_CanvasChannel.Objects
                    If canvas.Viewport.IsVisible(Bounds) Then
                        GH_CapsuleRenderEngine.RenderInputGrip(graphics, canvas.Viewport.Zoom, InputGrip, True)
                        GH_CapsuleRenderEngine.RenderOutputGrip(graphics, canvas.Viewport.Zoom, OutputGrip, True)

                        Dim wheel = New Circle(New Point3d(Pivot.X, Pivot.Y, 0), 100)
                        Owner.State.Wheel = wheel
                        Owner.State.RenderWheel(graphics, GH_Canvas.ZoomFadeMedium / 255D, Selected)
                    End If
            End Select
        End Sub
    End Class

    ''' <summary>
    ''' Parameter that converts incoming integers into colour palettes using a wheel state. The
    ''' state starts in the Triad style.
    ''' </summary>
    Public Class GH_ColourWheel
        Inherits GH_Param(Of GH_Colour)
        Implements IGH_StateAwareObject

        Public Sub New()
            MyBase.New(New GH_InstanceDescription("色轮", "Wheel", "创建一个色彩关联的调色板", "Params", "Input"))
            m_grips = New GH_ColourWheelState()
            m_grips.SetDefault(GH_ColourWheelStyle.Triad)
        End Sub

        Public Overrides Sub CreateAttributes()
            m_attributes = New GH_ColourWheelAttributes(Me)
        End Sub

        Protected Overrides ReadOnly Property Icon As Bitmap
            Get
                Return My.Resources.Res_ObjectIcons.Obj_ColourWheel_24x24
            End Get
        End Property

        Public Overrides ReadOnly Property Exposure As GH_Exposure
            Get
                Return GH_Exposure.tertiary Or GH_Exposure.dropdown
            End Get
        End Property

        ''' <summary>
        ''' Assigning Nothing installs a fresh state instead, so State is never Nothing for the
        ''' attributes, menus or data collection.
        ''' </summary>
        Public Property State As GH_ColourWheelState
            Get
                Return m_grips
            End Get
            Set(value As GH_ColourWheelState)
                If value Is Nothing Then
                    value = New GH_ColourWheelState()
                End If
                m_grips = value
            End Set
        End Property

        Private m_grips As GH_ColourWheelState

        Public Overrides ReadOnly Property ComponentGuid() As Guid
            Get
                Return New Guid("{51A2EDE9-8F8C-4fdf-A375-999C2062EAB7}")
            End Get
        End Property

        ''' <summary>
        ''' Appends the standard wire and data-structure items, then seven style choices, each wired
        ''' to a handler of the same shape.
        ''' </summary>
        Public Overrides Function AppendMenuItems(menu As ToolStripDropDown) As Boolean
            Menu_AppendWireDisplay(menu)
            Menu_AppendDisconnectWires(menu)
            Menu_AppendSeparator(menu)
            Menu_AppendFlattenParameter(menu)
            Menu_AppendGraftParameter(menu)
            Menu_AppendSimplifyParameter(menu)
            Menu_AppendSeparator(menu)

            Dim monochromatic = Menu_AppendItem(menu, "单色(&M)", AddressOf Menu_MonochromaticClicked,
                My.Resources.Res_ContextMenu.ColourWheelMonochromatic)
            Dim bichromatic = Menu_AppendItem(menu, "双色(&B)", AddressOf Menu_BichromaticClicked,
                My.Resources.Res_ContextMenu.ColourWheelBichromatic)
            Dim trichromatic = Menu_AppendItem(menu, "三色(&T)", AddressOf Menu_TrichromaticClicked,
                My.Resources.Res_ContextMenu.ColourWheelTrichromatic)
            Dim tetrachromatic = Menu_AppendItem(menu, "四色(&T)", AddressOf Menu_TetrachromaticClicked,
                My.Resources.Res_ContextMenu.ColourWheelTetrachromatic)
            Menu_AppendSeparator(menu)

            Dim complementary = Menu_AppendItem(menu, "互补(&C)", AddressOf Menu_ComplementaryClicked,
                 My.Resources.Res_ContextMenu.ColourWheelComplementary)
            Dim triad = Menu_AppendItem(menu, "三分(&T)", AddressOf Menu_TriadClicked, My.Resources.Res_ContextMenu.ColourWheelTriad)
            Dim tetrad = Menu_AppendItem(menu, "四分(&T)", AddressOf Menu_TetradClicked, My.Resources.Res_ContextMenu.ColourWheelTetrad)
            Menu_AppendSeparator(menu)

            monochromatic.ToolTipText = "单个连续的色彩范围."
            bichromatic.ToolTipText = "两个独立的色彩范围."
            trichromatic.ToolTipText = "三个独立的色彩范围."
            tetrachromatic.ToolTipText = "四个独立的色彩范围."

            complementary.ToolTipText = "两个互补的色彩范围."
            triad.ToolTipText = "三个等分的色彩范围."
            tetrad.ToolTipText = "四个等分的色彩范围."

            Menu_AppendObjectHelp(menu)
            Return True
        End Function

        ''' <summary>
        ''' Clicking the current style does nothing and records no undo. Otherwise the undo is
        ''' recorded before the change. The LowestIndex grip is then passed back through SetGrip
        ''' under the new style, and the solution is expired so the palettes are rebuilt.
        ''' </summary>
        Private Sub Menu_MonochromaticClicked(sender As Object, e As EventArgs)
            If State.Style = GH_ColourWheelStyle.Monochromatic Then
                Return
            End If

            RecordUndoEvent("单色")
            State.Style = GH_ColourWheelStyle.Monochromatic
            State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Same sequence as the monochromatic handler, for the bichromatic style.
        ''' </summary>
        Private Sub Menu_BichromaticClicked(sender As Object, e As EventArgs)
            If State.Style = GH_ColourWheelStyle.Bichromatic Then
                Return
            End If

            RecordUndoEvent("双色")
            State.Style = GH_ColourWheelStyle.Bichromatic
            State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Same sequence as the monochromatic handler, for the trichromatic style.
        ''' </summary>
        Private Sub Menu_TrichromaticClicked(sender As Object, e As EventArgs)
            If State.Style = GH_ColourWheelStyle.Trichromatic Then
                Return
            End If

            RecordUndoEvent("三色")
            State.Style = GH_ColourWheelStyle.Trichromatic
            State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Same sequence as the monochromatic handler, for the tetrachromatic style.
        ''' </summary>
        Private Sub Menu_TetrachromaticClicked(sender As Object, e As EventArgs)
            If State.Style = GH_ColourWheelStyle.Tetrachromatic Then
                Return
            End If

            RecordUndoEvent("四色")
            State.Style = GH_ColourWheelStyle.Tetrachromatic
            State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Same sequence as the monochromatic handler, for the complementary style.
        ''' </summary>
        Private Sub Menu_ComplementaryClicked(sender As Object, e As EventArgs)
            If State.Style = GH_ColourWheelStyle.Complementary Then
                Return
            End If

            RecordUndoEvent("互补")
            State.Style = GH_ColourWheelStyle.Complementary
            State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Same sequence as the monochromatic handler, for the triad style.
        ''' </summary>
        Private Sub Menu_TriadClicked(sender As Object, e As EventArgs)
            If State.Style = GH_ColourWheelStyle.Triad Then
                Return
            End If

            RecordUndoEvent("三分")
            State.Style = GH_ColourWheelStyle.Triad
            State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))
            ExpireSolution(True)
        End Sub

        ''' <summary>
        ''' Same sequence as the monochromatic handler, for the tetrad style.
        ''' </summary>
        Private Sub Menu_TetradClicked(sender As Object, e As EventArgs)
            If State.Style = GH_ColourWheelStyle.Tetrad Then
                Return
            End If

            RecordUndoEvent("四分")
            State.Style = GH_ColourWheelStyle.Tetrad
            State.SetGrip(GH_ColourWheelGrip.LowestIndex, State.GetGrip(GH_ColourWheelGrip.LowestIndex))
            ExpireSolution(True)
        End Sub


        ''' <summary>
        ''' Gathers integers from every source, keeping their paths, then produces one palette per
        ''' grafted branch. With no sources, the output stays empty.
        ''' </summary>
        Protected Overrides Sub CollectVolatileData_FromSources()
            VolatileData.Clear()
            If SourceCount = 0 Then Return

            Dim dataTree = New DataTree(Of Integer)()
            For Each source As IGH_Param In Sources
                ' The source is asked to collect first. Sources that still end up neither
                ' Collected nor Computed contribute nothing.
                source.CollectData()
                If Not (source.Phase = GH_SolutionPhase.Collected OrElse source.Phase = GH_SolutionPhase.Computed) Then
                    Continue For
                End If

                For j As Integer = 0 To source.VolatileData.PathCount - 1
                    Dim invariantPath As GH_Path = source.VolatileData(j)
                    Dim branch = source.VolatileData.Branch(j)

                    ' Empty source branches are kept as empty paths so the tree structure
                    ' survives. Null items count as 0, and items that cannot be converted to an
                    ' integer raise an error and are dropped.
                    If branch.Count = 0 Then
                        dataTree.EnsurePath(invariantPath)
                    Else
                        For Each obj As IGH_Goo In branch
                            Dim n As Integer
                            If obj Is Nothing Then
                                dataTree.Add(0, invariantPath)
                            ElseIf GH_Convert.ToInt32(obj, n, GH_Conversion.Both) Then
                                dataTree.Add(n, invariantPath)
                            Else
                                AddRuntimeMessage(GH_RuntimeMessageLevel.Error, "色轮只接受整数")
                            End If
                        Next
                    End If
                Next
            Next

            ' Grafting gives each integer its own branch, so each palette is driven by that
            ' branch's first integer.
            dataTree.Graft(False)
            Dim cPointer = 0
            For i As Integer = 0 To dataTree.BranchCount - 1
                ' The first argument of CreatePalette grows by 3 per branch: 3 for the first
                ' branch, 6 for the second, 9 for the third.
                cPointer += 3
                Dim branchiPath = dataTree.Path(i)
                Dim branchiInts = dataTree.Branch(branchiPath)
                Dim cs = State.CreatePalette(cPointer, branchiInts(0))
                Dim temp_list = New List(Of GH_Colour)()
                For Each c As Color In cs
                    temp_list.Add(New GH_Colour(c))
                Next
                ' The palette's colours are stored under the same path as the integer that
                ' produced them.
                m_data.AppendRange(temp_list, branchiPath)
            Next

            m_data.TrimExcess()
        End Sub

        ''' <summary>
        ''' Serialization of the wheel is delegated to the state. The base parameter data is written
        ''' afterwards.
        ''' </summary>
        Public Overrides Function Write(writer As GH_IWriter) As Boolean
            State.Write(writer)
            Return MyBase.Write(writer)
        End Function

        Public Overrides Function Read(reader As GH_IReader) As Boolean
            ' The state is reset to the Triad defaults first, so anything State.Read does not
            ' overwrite starts from those defaults rather than from the previous state.
            State.SetDefault(GH_ColourWheelStyle.Triad)
            State.Read(reader)
            Return MyBase.Read(reader)
        End Function

        ''' <summary>
        ''' Snapshots the wheel state as XML using the same State.Write used for files, inside a
        ''' chunk named "Wheel".
        ''' </summary>
        Public Function SaveState() As String Implements IGH_StateAwareObject.SaveState
            Dim xml = New GH_IO.Serialization.GH_LooseChunk("Wheel")
            State.Write(xml)
            Return xml.Serialize_Xml()
        End Function

        ''' <summary>
        ''' Restores a snapshot made by SaveState into the existing state object. Unlike Read, it
        ''' neither resets defaults first nor expires the solution.
        ''' </summary>
        Public Sub LoadState(stateXml As String) Implements IGH_StateAwareObject.LoadState
            Dim xml = New GH_IO.Serialization.GH_LooseChunk("Wheel")
            xml.Deserialize_Xml(stateXml)
            State.Read(xml)
        End Sub
    End Class
End Namespace
