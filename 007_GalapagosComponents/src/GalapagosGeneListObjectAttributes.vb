' Draws a resizable Grasshopper component and handles its mouse input. The body shows one
' horizontal slider per owner value, with an index column on the left and a vertical scrollbar on
' the right. The layout properties derive nested rectangles from Bounds: the content area, the
' index column, the scroll strip and the slider column between them. ItemBounds stacks the rows
' beneath a top edge shifted by the scroll offset. The mouse handlers share one mode field: a
' press starts a scrollbar drag or a temporary row slider, moves apply the drag and write values
' back to the owner, and release clears the state. PrepareForRender sizes the scrollbar before
' Render draws it, and the scroll offset is saved with the document.
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.GUI
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Types
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Public Class GalapagosGeneListObjectAttributes
    Inherits GH_ResizableAttributes(Of GalapagosGeneListObject)

    ''' <summary>
    ''' Vertical spacing between rows; each row rectangle is one unit taller, so neighbouring rows
    ''' overlap by a single unit and share an edge.
    ''' </summary>
    Private Const SliderHeight As Integer = 16
    ''' <summary>
    ''' Holds the scroll position as a fraction of the scrollable distance, which SliderBlockStart
    ''' turns into a pixel shift.
    ''' </summary>
    Private m_scroll As GH_ScrollBarVerticalBase
    ''' <summary>
    ''' Exists only between a press on a row and the matching release; its TickCount carries the
    ''' index of the row being dragged.
    ''' </summary>
    Private m_slider As GH_SliderBase
    Private m_mode As MouseMode = MouseMode.None

    Public Sub New(ByVal owner As GalapagosGeneListObject)
        MyBase.New(owner)
        m_scroll = New GH_ScrollBarVerticalBase()
        ' Default size; with 6-unit borders this leaves an 188 by 80 content area, room for five
        ' rows.
        Bounds = New Rectangle(0, 0, 200, 92)
        m_scroll.OffsetNormalised = 0.0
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

    Protected Overrides ReadOnly Property MinimumSize As Size
        Get
            Return New Size(100, 44)
        End Get
    End Property

    Protected Overrides ReadOnly Property SizingBorders As Padding
        Get
            Return New Padding(6)
        End Get
    End Property

    Private ReadOnly Property ContentRegion As Rectangle
        Get
            ' Works in floating point and converts back at the end; e.g. Bounds (0,0,200,92) gives
            ' content (6,6,188,80).
            Dim _rec As RectangleF = Bounds

            Dim _pad As Padding = SizingBorders
            _rec.X += _pad.Left
            _rec.Y += _pad.Top
            _rec.Width -= _pad.Horizontal
            _rec.Height -= _pad.Vertical
            Return GH_Convert.ToRectangle(_rec)
        End Get
    End Property

    Private ReadOnly Property IndexRegion As Rectangle
        Get
            Dim _rec As Rectangle = ContentRegion

            Dim _number As String = Owner.Count.ToString()
            ' Sizes the column for the widest label by repeating the digit 8 once per digit of the
            ' count; e.g. Count 150 gives "888", and the labels only reach 149.
            _number = New String("8"c, _number.Length)
            Dim _width As Integer = GH_FontServer.StringWidth(_number, GH_FontServer.ConsoleSmall)

            _rec.Width = _width + 2
            Return _rec
        End Get
    End Property

    Private ReadOnly Property SliderRegion As Rectangle
        Get
            Dim _index As Rectangle = IndexRegion
            Dim _scroll As Rectangle = ScrollRegion
            ' The slider column fills the space between the index column and a 2-unit gap before
            ' the scroll strip.
            Return Rectangle.FromLTRB(_index.Right, _index.Top, _scroll.Left - 2, _index.Bottom)
        End Get
    End Property

    Private ReadOnly Property ScrollRegion As Rectangle
        Get
            Dim _rec As Rectangle = ContentRegion
            _rec.X = _rec.Right - 8
            _rec.Width = 8
            _rec.Height -= 1
            ' Takes an 8-unit strip at the right edge, trims one unit off the bottom, then shrinks
            ' one unit on every side; content (6,6,188,80) gives (187,7,6,77).
            _rec.Inflate(-1, -1)
            Return _rec
        End Get
    End Property

    ''' <summary>
    ''' Both lists are always replaced, stay empty when there are no values, and hold entries in
    ''' matching order so entry i of each belongs to value i.
    ''' </summary>
    Private Sub ItemBounds(ByRef indexRectangles As List(Of Rectangle), ByRef sliderRectangles As List(Of Rectangle))
        indexRectangles = New List(Of Rectangle)()
        sliderRectangles = New List(Of Rectangle)()

        If Owner.Count = 0 Then Exit Sub

        Dim _index As Rectangle = IndexRegion
        Dim _slider As Rectangle = SliderRegion

        Dim _indexLeft As Integer = _index.Left
        Dim _indexRight As Integer = _index.Right
        Dim _sliderLeft As Integer = _slider.Left
        Dim _sliderRight As Integer = _slider.Right
        ' When scrolled, this top can lie above the slider region, so early rows get negative
        ' offsets; callers clip or test them against the content area.
        Dim _top As Integer = SliderBlockStart

        For i = 0 To Owner.Count - 1
            indexRectangles.Add(Rectangle.FromLTRB(_indexLeft, _top, _indexRight, _top + SliderHeight + 1))
            sliderRectangles.Add(Rectangle.FromLTRB(_sliderLeft, _top, _sliderRight, _top + SliderHeight + 1))
            _top += SliderHeight
        Next
    End Sub

    Private ReadOnly Property SliderBlockHeight As Integer
        Get
            Return Owner.Count * SliderHeight
        End Get
    End Property

    Private ReadOnly Property SliderBlockStart As Integer
        Get
            Dim _region As Rectangle = SliderRegion

            Dim _height As Integer = _region.Height
            Dim _content As Integer = SliderBlockHeight
            ' If all rows fit, the scroll offset is ignored and rows start at the region top.
            If _content <= _height Then Return _region.Top

            Dim _scroll As Integer = _content - _height

            ' e.g. 10 values give 160 units of rows in an 80-unit region, so 80 units can scroll;
            ' an offset of 0.5 moves the block up by 40.
            Dim _offset As Double = m_scroll.OffsetNormalised * _scroll
            Return Convert.ToInt32(_region.Y - _offset)
        End Get
    End Property

    Public Overrides Function RespondToMouseDown(ByVal sender As GH_Canvas, ByVal e As GH_CanvasMouseEvent) As GH_ObjectResponse
        If e.Button = MouseButtons.Left Then
            m_mode = MouseMode.None

            Dim _scrollRegion As Rectangle = ScrollRegion
            Dim _scroll As RectangleF = _scrollRegion
            ' A press in the strip but off the thumb is consumed without scrolling.
            If _scroll.Contains(e.CanvasLocation) Then
                Dim _scrollZone As RectangleF = m_scroll.ScrollBar(_scroll)
                If _scrollZone.Contains(e.CanvasLocation) Then
                    m_mode = MouseMode.Scrolling
                    m_scroll.BeginDrag(_scroll, e.CanvasY)
                    ' Capture routes the following moves and the release to this object until it
                    ' is released.
                    Return GH_ObjectResponse.Capture
                End If
                Return GH_ObjectResponse.Handled
            End If

            Dim _contentRegion As Rectangle = ContentRegion
            Dim _content As RectangleF = _contentRegion
            If _content.Contains(e.CanvasLocation) Then
                Dim _indexRegionList As List(Of Rectangle) = Nothing
                Dim _sliderRegionList As List(Of Rectangle) = Nothing
                ItemBounds(_indexRegionList, _sliderRegionList)

                ' Rows scrolled out of view can still be tested, but the content-area check above
                ' limits hits to the visible part.
                For i = 0 To _sliderRegionList.Count - 1
                    Dim _sliderRegion As RectangleF = _sliderRegionList(i)
                    If _sliderRegion.Contains(e.CanvasLocation) Then
                        m_slider = New GH_SliderBase()
                        m_slider.DecimalPlaces = Owner.Decimals
                        m_slider.Minimum = Owner.Minimum
                        m_slider.Maximum = Owner.Maximum
                        m_slider.Value = Owner.Value(i)
                        m_slider.GripDisplay = GH_SliderGripDisplay.Numeric
                        m_slider.Bounds = GH_Convert.ToRectangle(_sliderRegion)
                        m_slider.TickCount = i
                        ' If the slider does not take the press, the temporary slider is dropped
                        ' and the canvas handles the press normally.
                        If m_slider.MouseDown(e.WinFormsEventArgs, e.CanvasLocation) Then
                            m_mode = MouseMode.SlideStart
                            Return GH_ObjectResponse.Capture
                        End If
                        m_slider = Nothing
                        Return MyBase.RespondToMouseDown(sender, e)
                    End If
                Next
            End If
        End If

        Return MyBase.RespondToMouseDown(sender, e)
    End Function

    Public Overrides Function RespondToMouseMove(sender As Grasshopper.GUI.Canvas.GH_Canvas, e As Grasshopper.GUI.GH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.GH_ObjectResponse
        Select Case m_mode
            Case MouseMode.Scrolling
                If (m_scroll.ContinueDrag(e.CanvasY)) Then
                    sender.Refresh()
                End If
                Return GH_ObjectResponse.Handled
            Case MouseMode.SlideStart, MouseMode.Sliding
                If m_slider Is Nothing Then
                    m_mode = MouseMode.None
                    Return GH_ObjectResponse.Release
                End If

                ' The undo record is made on the first move rather than on the press, so a click
                ' without a drag leaves no undo entry and a drag makes exactly one.
                If m_mode = MouseMode.SlideStart Then
                    Owner.RecordUndoEvent("Sub-Slider drag")
                    m_mode = MouseMode.Sliding
                End If

                If (m_slider.MouseMove(e.WinFormsEventArgs, e.CanvasLocation)) Then
                    ' Writes the new value into the row saved in TickCount, then expires the
                    ' solution so downstream components recompute, and repaints.
                    Owner.Value(m_slider.TickCount) = m_slider.Value
                    Owner.ExpireSolution(True)
                    sender.Invalidate()
                End If

                Return GH_ObjectResponse.Handled
            Case Else
                ' Any other mode clears a leftover slider before passing the move to the base
                ' class.
                m_slider = Nothing
                m_mode = MouseMode.None
                Return MyBase.RespondToMouseMove(sender, e)
        End Select
    End Function

    Public Overrides Function RespondToMouseUp(sender As Grasshopper.GUI.Canvas.GH_Canvas, e As Grasshopper.GUI.GH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.GH_ObjectResponse
        If m_mode = MouseMode.Scrolling Then
            m_mode = MouseMode.None
            Return GH_ObjectResponse.Release
        End If
        If m_mode = MouseMode.SlideStart OrElse m_mode = MouseMode.Sliding Then
            m_mode = MouseMode.None
            m_slider = Nothing
            Return GH_ObjectResponse.Release
        End If
        Return MyBase.RespondToMouseUp(sender, e)
    End Function

    Public Overrides Function RespondToMouseDoubleClick(sender As Grasshopper.GUI.Canvas.GH_Canvas, e As Grasshopper.GUI.GH_CanvasMouseEvent) As Grasshopper.GUI.Canvas.GH_ObjectResponse
        ' A double-click anywhere on the component opens the owner's editor.
        Owner.ShowEditor()
        Return GH_ObjectResponse.Handled
    End Function


    Protected Overrides Sub PrepareForRender(ByVal canvas As GH_Canvas)
        MyBase.PrepareForRender(canvas)

        ' Feeds the scrollbar the total row height against the visible height, so the thumb size
        ' and offset range match the current count and size.
        m_scroll.Content = SliderBlockHeight
        m_scroll.Display = ContentRegion.Height
        m_scroll.Minimum = SliderHeight
    End Sub

    Protected Overrides Sub Render(ByVal canvas As GH_Canvas, ByVal graphics As Graphics, ByVal channel As GH_CanvasChannel)
        Select Case channel
            Case GH_CanvasChannel.Objects
                Dim _capsule As GH_Capsule = GH_Capsule.CreateCapsule(Bounds, GH_Palette.Blue, 3, 6)
                _capsule.AddOutputGrip(OutputGrip.Y)
                _capsule.Render(graphics, Selected, Owner.Locked, True)
                _capsule.Dispose()

                ' Sliders are drawn over the capsule, and the scroll thumb is drawn after them so
                ' it stays on top.
                RenderSliders(graphics, canvas.Viewport.Zoom)

                graphics.SmoothingMode = SmoothingMode.HighQuality

                ' The thumb is filled as a translucent dark rounded rectangle inside the scroll
                ' strip.
                Dim _scroll As Rectangle = m_scroll.ScrollBar(ScrollRegion)
                Dim _capsulePath As GraphicsPath = GH_CapsuleRenderEngine.CreateRoundedRectangle(_scroll, 8)

                Dim _backBrush As New SolidBrush(Color.FromArgb(100, 0, 0, 0))
                graphics.FillPath(_backBrush, _capsulePath)
                _backBrush.Dispose()

                _capsulePath.Dispose()
        End Select
    End Sub

    Private Sub RenderSliders(ByVal graphics As Graphics, ByVal zoom As Single)
        ' Below half zoom the content area is not drawn at all.
        If zoom < 0.5F Then Exit Sub
        If zoom = 1.0F Then
            graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
        Else
            graphics.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
        End If

        ' One slider object is reused for every row; only its value and bounds change per row.
        Dim _slider As New GH_SliderBase()
        _slider.Minimum = Owner.Minimum
        _slider.Maximum = Owner.Maximum
        _slider.DecimalPlaces = Owner.Decimals

        With _slider
            .Padding = New Padding(0)
            .DrawControlBorder = False
            .DrawControlShadows = False
            .DrawControlBackground = False
            .GripDisplay = GH_SliderGripDisplay.Numeric
            .RailDisplay = GH_SliderRailDisplay.Etched
            .TickDisplay = GH_SliderTickDisplay.None
            .TickCount = 5
            .TickFrequency = 2
            .RailDarkColour = Color.FromArgb(20, 0, 0, 0)
        End With

        Dim _widgetRegion As Rectangle = ContentRegion
        graphics.FillRectangle(Brushes.LightGray, _widgetRegion)
        ' Clipping keeps partly scrolled rows from drawing outside the content area.
        graphics.SetClip(_widgetRegion)

        Dim _indexRegionList As List(Of Rectangle) = Nothing
        Dim _sliderRegionList As List(Of Rectangle) = Nothing
        ItemBounds(_indexRegionList, _sliderRegionList)

        Dim _indexFormat As New StringFormat()
        _indexFormat.Alignment = StringAlignment.Far
        _indexFormat.LineAlignment = StringAlignment.Center
        _indexFormat.Trimming = StringTrimming.EllipsisCharacter

        For i = 0 To _indexRegionList.Count - 1
            ' Rows are ordered top to bottom, so rows above are skipped and the loop stops at the
            ' first row below.
            If _indexRegionList(i).Bottom < _widgetRegion.Top Then Continue For
            If _indexRegionList(i).Top > _widgetRegion.Bottom Then Exit For

            ' Labels are zero-based and match the row's value index.
            graphics.DrawString(i.ToString(), GH_FontServer.ConsoleSmall, Brushes.Black, _indexRegionList(i), _indexFormat)

            _slider.Value = Owner.Value(i)
            _slider.Bounds = _sliderRegionList(i)
            _slider.Render(graphics)
        Next

        _indexFormat.Dispose()

        ' The clip is removed first so the shadow and border can be drawn on the content edge.
        graphics.ResetClip()
        graphics.SmoothingMode = SmoothingMode.HighQuality
        GH_GraphicsUtil.ShadowRectangle(graphics, _widgetRegion, 10, 50)
        graphics.DrawRectangle(Pens.Black, _widgetRegion)
    End Sub

    Private Enum MouseMode
        None
        Scrolling
        SlideStart
        Sliding
    End Enum

    Public Overrides Function Write(ByVal writer As GH_IO.Serialization.GH_IWriter) As Boolean
        ' The scroll position is written under its own key before the base class writes its data.
        writer.SetDouble("SliderScroll", m_scroll.OffsetNormalised)
        Return MyBase.Write(writer)
    End Function

    Public Overrides Function Read(ByVal reader As GH_IO.Serialization.GH_IReader) As Boolean
        Dim _offset As Double = 0.0
        ' If the key is missing, the offset stays 0 and the list opens scrolled to the top.
        reader.TryGetDouble("SliderScroll", _offset)
        m_scroll.OffsetNormalised = _offset
        Return MyBase.Read(reader)
    End Function

End Class
