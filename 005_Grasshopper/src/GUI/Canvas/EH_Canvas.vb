' Implements the canvas control that draws a document and routes keyboard, mouse and drag-and-drop
' input to interactions, widgets and document objects. Regen draws into an off-screen buffer in
' stages: buffer check, background, document channels, widgets, then a base repaint. The Paint
' handler only copies that buffer to the screen. Mouse and key events go down a chain: the running
' interaction, the active widget, the active object, then (for most mouse events) the widgets and
' objects under the cursor, then default behaviour, and the first step that claims an event ends
' it. A handler that answers Capture becomes the active one and is asked first until it answers
' Release or, in most handlers, Handled. Tiled hi-res export briefly swaps in a tile viewport and
' a bitmap surface, then restores the viewport and rebuilds the buffer.
Imports System
Imports System.Drawing
Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.IO.Path

Imports Grasshopper.GUI.Canvas.Interaction
Imports Grasshopper.GUI.Widgets

Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Data
Imports Grasshopper.Kernel.Special
Imports Grasshopper.Kernel.Parameters
Imports Grasshopper.Kernel.Attributes
Imports Grasshopper.Kernel.Components
Imports Grasshopper.Plugin

Namespace Grasshopper.GUI.Canvas
    Partial Public Class GH_Canvas
        Inherits System.Windows.Forms.UserControl

#Region "Member variables"

        'View related
        Protected m_Viewport As New GH_Viewport(New Point(20, 20))
        ''' <summary>
        ''' The painter is bound to this canvas when it is created; the background and middle-ground
        ''' stages of Regen draw through it.
        ''' </summary>
        Protected m_Painter As New GH_Painter(Me)

        'Canvas related
        Protected m_Widgets As New List(Of IGH_Widget)
        ''' <summary>
        ''' The widget that has captured input; while set, it gets key and mouse events right after
        ''' the active interaction and before any hit-testing. Setting it through ActiveWidget also
        ''' adds a widget not yet in m_Widgets.
        ''' </summary>
        Protected m_ActiveWidget As IGH_Widget
        ''' <summary>
        ''' The running mouse interaction (zoom, pan, drag, wire or window select in the shown
        ''' code). It is first in every input chain, and replacing it through ActiveInteraction
        ''' destroys the old one.
        ''' </summary>
        Protected m_Interaction As IGH_MouseInteraction
        ''' <summary>
        ''' The object attributes that have captured input; they see events after the interaction
        ''' and the active widget, and are cleared when they answer Release or Handled.
        ''' </summary>
        Protected m_ActiveObject As IGH_ResponsiveObject

        'Double buffer unit
        Protected m_Buffer As Drawing.BufferedGraphicsContext
        ''' <summary>
        ''' The buffer surface that Regen draws into and Paint copies to the screen. During hi-res
        ''' export it is set to Nothing, so Paint skips and the next Regen builds a new buffer.
        ''' </summary>
        Protected m_BufferGraphics As Drawing.BufferedGraphics
        ''' <summary>
        ''' The surface every drawing stage writes to: normally the buffer's Graphics, but the
        ''' output bitmap's Graphics during GenerateHiResImage. Nothing means no buffer is ready
        ''' yet.
        ''' </summary>
        Protected m_Graphics As Graphics

#End Region

#Region "Events"

        ''' <summary>
        ''' Raised through OnViewportChanged, which RecreateBuffer calls after resizing and
        ''' re-projecting the viewport.
        ''' </summary>
        Public Event ViewportChanged(ByVal sender As Object, ByVal e As GH_CanvasViewportChangedEventArgs)
        ''' <summary>
        ''' Raised on key down and key up of Shift, Control or Alt before the key is offered to any
        ''' handler, so listeners hear about modifier changes even when a handler consumes the key.
        ''' </summary>
        Public Event ModifiersChanged(ByVal sender As Object, ByVal e As EventArgs)

#End Region

        Public Sub New()
            InitializeComponent()

            ' With AllPaintingInWmPaint and UserPaint set and OnPaintBackground left empty, the
            ' only thing that reaches the screen is the buffer copy in the Paint handler. The
            ' framework's own double buffering stays off because the canvas keeps its own buffer.
            SetStyle(ControlStyles.AllPaintingInWmPaint, True)
            SetStyle(ControlStyles.UserPaint, True)
            SetStyle(ControlStyles.OptimizedDoubleBuffer, False)

            ' The widget list is built before the canvas registers in m_canvases and calls
            ' Instances.OnCanvasCreated, so code reacting to that call already finds the built-in
            ' widgets.
            RecreateWidgetList()
            m_Tooltip.Target = Me
            m_canvases.Add(Me)
            Instances.OnCanvasCreated(Me)
        End Sub

        ''' <summary>
        ''' Returns the live list, not a copy, so changes made by callers affect drawing and
        ''' hit-testing directly. AllWidgets returns the same list.
        ''' </summary>
        Public ReadOnly Property Widgets() As List(Of IGH_Widget)
            Get
                Return m_Widgets
            End Get
        End Property

        ''' <summary>
        ''' Rebuilds the list with the four built-in widgets in a fixed order. That order is also
        ''' their render order and the order in which they are offered mouse events and tooltips.
        ''' Widgets added later through ActiveWidget are dropped by a rebuild.
        ''' </summary>
        Public Sub RecreateWidgetList()
            If (m_Widgets Is Nothing) Then
                m_Widgets = New List(Of IGH_Widget)
            Else
                m_Widgets.Clear()
            End If

            m_Widgets.Add(New GH_CompassWidget())

            Dim w_align As New GH_AlignWidget()
            m_Widgets.Add(w_align)
            m_Widgets.Add(New GH_MarkovWidget())
            m_Widgets.Add(New GH_MessageWidget())

            ClaimAllWidgets()
        End Sub

        ''' <summary>
        ''' Sets Owner on every widget in the list. A widget added to Widgets directly gets an Owner
        ''' only through this call or through the ActiveWidget setter.
        ''' </summary>
        Public Sub ClaimAllWidgets()
            For Each w As IGH_Widget In m_Widgets
                w.Owner = Me
            Next
        End Sub



        ''' <summary>
        ''' Public so other code can raise ViewportChanged; in this file only RecreateBuffer calls
        ''' it.
        ''' </summary>
        Public Sub OnViewportChanged()
            RaiseEvent ViewportChanged(Me, New GH_CanvasViewportChangedEventArgs(Me))
        End Sub

#Region "Paint events"

        ''' <summary>
        ''' This method is ignored to prevent automatic painting by the Windows Form System.
        ''' </summary>
        ''' <param name="e"></param>
        Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
        End Sub

        Private Sub GH_Canvas_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
            ' Paint never draws anything itself. It copies the buffer filled by Regen onto the
            ' graphics of the paint event (the window's graphics the buffer was made on can go
            ' stale), and does nothing while there is no buffer, for example during a hi-res export.
            If (m_Buffer Is Nothing) Then Return
            If (m_Graphics Is Nothing) Then Return

            m_BufferGraphics.Render(e.Graphics)
        End Sub

        ''' <summary>
        ''' Every resize regenerates the canvas. Regen_Instantiate sees that the buffer no longer
        ''' matches the client size and rebuilds it; sizes under 5 pixels skip drawing.
        ''' </summary>
        Private Sub GH_Canvas_SizeChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.SizeChanged
            Regen()
        End Sub

#End Region

#Region "Properties"

        Public ReadOnly Property Graphics() As Graphics
            Get
                Return m_Graphics
            End Get
        End Property

        Public ReadOnly Property Painter() As GH_Painter
            Get
                Return m_Painter
            End Get
        End Property

        Public ReadOnly Property Viewport() As GH_Viewport
            Get
                Return m_Viewport
            End Get
        End Property

        Public ReadOnly Property AllWidgets() As List(Of IGH_Widget)
            Get
                Return m_Widgets
            End Get
        End Property

        ''' <summary>
        ''' True while an interaction owns the mouse; the tooltip handler uses it to stay silent.
        ''' </summary>
        Public ReadOnly Property IsActiveInteraction() As Boolean
            Get
                Return (Not m_Interaction Is Nothing)
            End Get
        End Property

        Public ReadOnly Property IsActiveWidget() As Boolean
            Get
                Return (Not m_ActiveWidget Is Nothing)
            End Get
        End Property

        Public ReadOnly Property IsActiveObject() As Boolean
            Get
                Return (Not m_ActiveObject Is Nothing)
            End Get
        End Property

        Public Property ActiveInteraction() As IGH_MouseInteraction
            Get
                Return m_Interaction
            End Get
            Set(ByVal value As IGH_MouseInteraction)
                ' The outgoing interaction is destroyed before the new one is stored. Every
                ' assignment, including Nothing, regenerates the canvas, so the screen shows the
                ' change at once.
                If (Not m_Interaction Is Nothing) Then m_Interaction.Destroy()
                m_Interaction = value
                Regen()
            End Set
        End Property

        Public Property ActiveWidget() As IGH_Widget
            Get
                Return m_ActiveWidget
            End Get
            Set(ByVal value As IGH_Widget)
                ' Unlike ActiveInteraction, this setter neither destroys the previous widget nor
                ' regenerates. A widget not yet in the list is appended and claimed, so after it
                ' releases it is still drawn and offered events as an inactive widget.
                m_ActiveWidget = value

                If (Not value Is Nothing) Then
                    If (Not m_Widgets.Contains(value)) Then
                        m_Widgets.Add(value)
                        value.Owner = Me
                    End If
                End If
            End Set
        End Property

        Public Property ActiveObject() As IGH_ResponsiveObject
            Get
                Return m_ActiveObject
            End Get
            Set(ByVal value As IGH_ResponsiveObject)
                ' Plain assignment: no regeneration and no notice to the object that loses focus.
                m_ActiveObject = value
            End Set
        End Property

#End Region

#Region "Private methods"

        ''' <summary>
        ''' Builds a new buffer for the current client rectangle through GH_DoubleBuffer.Create.
        ''' Only on Success does it size the viewport to the client area, recompute and apply the
        ''' projection on the new graphics, and raise ViewportChanged. Failure and InvalidClientArea
        ''' are passed back, and the viewport stays as it was.
        ''' </summary>
        Protected Function RecreateBuffer() As GH_DoubleBufferResult
            Select Case (GH_DoubleBuffer.Create(Me, m_BufferGraphics, m_Buffer, Me.ClientRectangle))
                Case GH_DoubleBufferResult.Success
                    m_Graphics = m_BufferGraphics.Graphics
                    m_Viewport.Width = Me.ClientRectangle.Width
                    m_Viewport.Height = Me.ClientRectangle.Height
                    m_Viewport.ComputeProjection()
                    ' A new Graphics starts with an identity transform, so the projection must be
                    ' applied again; otherwise everything would be drawn in unprojected canvas
                    ' coordinates.
                    m_Viewport.ApplyProjection(m_Graphics)
                    OnViewportChanged()

                    Return GH_DoubleBufferResult.Success
                Case GH_DoubleBufferResult.Failure
                    Return GH_DoubleBufferResult.Failure
                Case GH_DoubleBufferResult.InvalidClientArea
                    Return GH_DoubleBufferResult.InvalidClientArea
            End Select
        End Function

        ''' <summary>
        ''' Paint only shows the buffer, so a refresh draws the buffer anew first.
        ''' </summary>
        Public Overrides Sub Refresh()
            Regen()
        End Sub

        ''' <summary>
        ''' Redraws the whole buffer and then shows it. Any stage can return False to stop the pass.
        ''' When that happens Regen_Finalize, the only stage that asks for a repaint, is not
        ''' reached.
        ''' </summary>
        Public Sub Regen()
            Static bDisplayObjects As Boolean = True

            Try

                If Not Regen_Instantiate() Then Return
                If Not Regen_DrawBackGround() Then Return
                ' With object display off, the middle ground and widgets are replaced by a
                ' translucent red cover over the background.
                If bDisplayObjects Then
                    If Not Regen_DrawMiddleGround() Then Return
                    If Not Regen_DrawWidgets() Then Return
                Else
                    If Not Regen_DrawInvalidSurface() Then Return
                End If
                If Not Regen_Finalize() Then Return

            Catch ex As Exception
                ' bDisplayObjects is a Static local, so it keeps its value between calls on this canvas.
                ' Once it is set to False here, every later Regen draws only the background and
                ' the red invalid overlay. The middle ground and widgets stay hidden for the rest
                ' of this canvas's life.
                MsgBox("An exception was thrown inside the drawing pipeline:" + ASSERT_Util.lf + "Source: " + ex.Source + ASSERT_Util.lf _
                   + "Type: " + ex.Message + ASSERT_Util.lf + ASSERT_Util.lf + ASSERT_Util.lf + "The display of objects will be disabled to prevent" + ASSERT_Util.lf _
                   + "this from happening again. Please save the file under a " + _
                                                        "different name and close Rhino." + ASSERT_Util.lf + _
                                              "We'd appreciate it if you send the file in question to support@software.example", _
                                              MsgBoxStyle.OkOnly, "Grasshopper display error")
                bDisplayObjects = False
            End Try
        End Sub

        ''' <summary>
        ''' Shared by all canvases and not set in this file. CreatePreview uses it as the output
        ''' size, so it must hold a positive width and height first; a zero size makes the Bitmap
        ''' constructor throw.
        ''' </summary>
        Public Shared PreviewSize As Size

        ''' <summary>
        ''' Copies the current buffer into a 24-bit bitmap of at least 10 by 10 pixels, then scales
        ''' it into a PreviewSize image centred on the middle and framed. When there is no graphics
        ''' yet a Regen is tried first, and Nothing is returned if that still leaves none.
        ''' </summary>
        Public Function CreatePreview() As Bitmap 'Calls the refresh method
            If m_Graphics Is Nothing Then Regen()
            If m_Graphics Is Nothing Then Return Nothing

            Dim sys_size As Size = ClientSize
            Dim temp_bm As New Bitmap(Math.Max(sys_size.Width, 10), Math.Max(ClientSize.Height, 10), Imaging.PixelFormat.Format24bppRgb)
            Dim temp_g As Graphics = Graphics.FromImage(temp_bm)
            m_BufferGraphics.Render(temp_g)

            Dim preview As New Bitmap(PreviewSize.Width, PreviewSize.Height, Imaging.PixelFormat.Format24bppRgb)
            Dim pv_g As Graphics = Graphics.FromImage(preview)

            ' The scale matches heights when the canvas is at least as wide as tall, otherwise
            ' widths; the scaled image is centred and its overflow cut off. Example: PreviewSize
            ' 100x60 and canvas 800x400 give scale 60/400 = 0.15 and a scaled size of 120x60. Then
            ' dst_x = -0.5*(120-100) = -10 and dst_y = 0, so 10 pixels are cut from each side.
            Dim scale_factor As Double = PreviewSize.Width / temp_bm.Width
            If temp_bm.Width >= temp_bm.Height Then scale_factor = PreviewSize.Height / temp_bm.Height

            Dim scaled_w As Integer = Convert.ToInt32(scale_factor * temp_bm.Width)
            Dim scaled_h As Integer = Convert.ToInt32(scale_factor * temp_bm.Height)

            Dim dst_x As Integer = Convert.ToInt32(-0.5 * (scaled_w - PreviewSize.Width))
            Dim dst_y As Integer = Convert.ToInt32(-0.5 * (scaled_h - PreviewSize.Height))

            pv_g.Clear(Color.White)
            pv_g.DrawImage(temp_bm, dst_x, dst_y, scaled_w, scaled_h)
            ' A white line one pixel in and a black line on the outermost pixels frame the
            ' preview. The -3 and -1 keep both lines inside the bitmap, because DrawRectangle
            ' covers width+1 pixels.
            pv_g.DrawRectangle(Pens.White, 1, 1, PreviewSize.Width - 3, PreviewSize.Height - 3)
            pv_g.DrawRectangle(Pens.Black, 0, 0, PreviewSize.Width - 1, PreviewSize.Height - 1)
            ' Only the intermediate bitmap is disposed; the returned preview belongs to the
            ' caller.
            temp_bm.Dispose()

            Return preview
        End Function

        ''' <summary>
        ''' Uses the current client size as the expected buffer size.
        ''' </summary>
        Public Function Regen_Instantiate() As Boolean
            Return Regen_Instantiate(ClientSize)
        End Function

        ''' <summary>
        ''' Makes sure a buffer of the requested size exists, then re-projects the viewport onto it.
        ''' A size under 5 pixels in either direction returns False at once. The buffer is created
        ''' when missing and rebuilt when the graphics' visible clip size differs from the requested
        ''' size. Any failure to create it returns False and stops Regen.
        ''' </summary>
        Public Function Regen_Instantiate(ByVal size_override As Size) As Boolean
            If size_override.Width < 5 Then Return False
            If size_override.Height < 5 Then Return False
            If m_Buffer Is Nothing Then If RecreateBuffer() <> GH_DoubleBufferResult.Success Then Return False
            If m_BufferGraphics Is Nothing Then Return False
            If (m_Graphics.VisibleClipBounds.Size <> size_override) Then
                If RecreateBuffer() <> GH_DoubleBufferResult.Success Then Return False
            End If
            If m_Buffer Is Nothing Then Return False
            If m_BufferGraphics Is Nothing Then Return False
            ' Read again on every pass, so m_Graphics refers to the current buffer even if another
            ' path replaced it.
            m_Graphics = m_BufferGraphics.Graphics

            If Viewport Is Nothing Then Return False
            ' The zoom is recorded in m_fadeZoom first. The projection is recomputed and applied
            ' on every pass, because the viewport may have been panned or zoomed since the last
            ' frame.
            m_fadeZoom = Viewport.Zoom
            Viewport.ComputeProjection()
            Viewport.ApplyProjection(m_Graphics)

            Return True
        End Function

        Public Function Regen_DrawBackGround() As Boolean
            ' Draws the background for the current viewport; this stage never reports failure.
            m_Painter.DrawBackground(Viewport)
            Return True
        End Function

        ''' <summary>
        ''' Covers the whole control with red at alpha 150 of 255. The transform is cached and reset
        ''' so the rectangle is in control pixels at any zoom, then restored so later stages still
        ''' draw in canvas coordinates. The -1 and +2 margins overlap every edge.
        ''' </summary>
        Protected Function Regen_DrawInvalidSurface() As Boolean
            Dim mxCache As Drawing2D.Matrix = Graphics.Transform
            Graphics.ResetTransform()

            Dim brInvalidView As New SolidBrush(Color.FromArgb(150, 255, 0, 0))
            Graphics.FillRectangle(brInvalidView, -1, -1, Viewport.Width + 2, Viewport.Height + 2)
            brInvalidView.Dispose()

            Graphics.Transform = mxCache
            Return True
        End Function

        Public Function Regen_DrawMiddleGround() As Boolean
            ' Without a document the painter draws a no-document message instead of objects.
            ' CanvasPostPaintObjects is raised in both cases, after all channels.
            If IsDocument Then
                ' The channels are painted in order, so later channels cover earlier ones.
                For channel As Integer = GH_CanvasChannel.First To GH_CanvasChannel.Last
                    m_Painter.DrawMiddleGround(Document, CType(channel, GH_CanvasChannel))
                Next
            Else
                m_Painter.DrawNoDocumentMessage()
            End If
            RaiseEvent CanvasPostPaintObjects(Me)

            Return True
        End Function

        ''' <summary>
        ''' Draws the visible widgets in list order, then raises CanvasPostPaintWidgets. When
        ''' GH_Document.EnableSolutions is off it adds a dark red frame and a lock icon, drawn in
        ''' control pixels through a temporarily reset transform. Nothing here reports failure.
        ''' </summary>
        Public Function Regen_DrawWidgets() As Boolean
            If m_Widgets Is Nothing Then Return True

            For Each widget As IGH_Widget In m_Widgets
                If (Not widget.Visible) Then Continue For
                widget.Render(Me)
            Next
            RaiseEvent CanvasPostPaintWidgets(Me)

            If (Not GH_Document.EnableSolutions) Then
                Dim mxCache As Drawing2D.Matrix = Graphics.Transform
                Graphics.ResetTransform()
                Graphics.SmoothingMode = Drawing2D.SmoothingMode.None

                Dim redPen As New Pen(Drawing.Color.DarkRed, 8)
                ' The 8-pixel pen is centred on the control edge, so about half its width falls
                ' inside the control.
                Graphics.DrawRectangle(redPen, 0, 0, Width, Height)
                redPen.Dispose()

                Dim iconLock As Bitmap = My.Resources.LockedSolver
                ' The icon sits 10 pixels from the left and bottom edges. For example, a 24-pixel
                ' icon on a 500-pixel-high canvas is drawn at y = 500 - 34 = 466.
                Graphics.DrawImage(iconLock, 10, Height - (iconLock.Height + 10), iconLock.Width, iconLock.Height)

                Graphics.Transform = mxCache
            End If

            Return True
        End Function

        ''' <summary>
        ''' Calls the base Refresh, not this class's override, which would call Regen again. The
        ''' base call repaints the control, and the Paint handler then copies the finished buffer to
        ''' the screen.
        ''' </summary>
        Public Function Regen_Finalize() As Boolean
            MyBase.Refresh()
            Return True
        End Function

#End Region

#Region "HighDef output"


        ''' <summary>
        ''' A rendered tile and its place in the tile grid. coordinate holds column and row indices
        ''' counted from the top-left tile, not pixels.
        ''' </summary>
        Public Class GH_ImageTile
            Public image As Bitmap
            Public coordinate As Point

            Sub New()
            End Sub
            Sub New(ByVal img As Bitmap, ByVal crd As Point)
                image = img
                coordinate = crd
            End Sub
        End Class

        Public Function GenerateHiResImage(ByVal def As GH_Document, ByVal zoom_factor As Single, ByVal backcolour As Color, ByVal tilesize As Size) As List(Of GH_ImageTile)
            ' Exports every object in the document; the object collection is copied into a new
            ' list before tiling.
            Return GenerateHiResImage(New List(Of IGH_DocumentObject)(def.Objects), zoom_factor, backcolour, tilesize)
        End Function

        ''' <summary>
        ''' Renders the given objects at zoom_factor as a grid of tiles no larger than tilesize. The
        ''' union of all object bounds is scaled by the zoom, padded, adjusted by RoundBox and split
        ''' into columns and rows, and each tile is drawn through its own viewport. Null or empty
        ''' input returns Nothing, not an empty list.
        ''' </summary>
        Public Function GenerateHiResImage(ByVal objs As List(Of IGH_DocumentObject), ByVal zoom_factor As Single, ByVal backcolour As Color, ByVal tilesize As Size) As List(Of GH_ImageTile)
            If objs Is Nothing Then Return Nothing
            If objs.Count = 0 Then Return Nothing

            'Calculate bounding box elements
            Dim total_bounds As RectangleF = objs(0).Attributes.Bounds
            For i As Integer = 1 To objs.Count - 1
                total_bounds = RectangleF.Union(total_bounds, objs(i).Attributes.Bounds)
            Next

            ' Scaling the bounds by the zoom gives the area in output pixels. For example, bounds
            ' at (100, 50) with size 400x300 at zoom 2 become (200, 100) with size 800x600.
            total_bounds.X = total_bounds.X * zoom_factor
            total_bounds.Y = total_bounds.Y * zoom_factor
            total_bounds.Width = total_bounds.Width * zoom_factor
            total_bounds.Height = total_bounds.Height * zoom_factor
            Dim total_rec As Rectangle = GH_Convert.ToRectangle(total_bounds)
            ' Inflate adds 20 to every side, so the example becomes (180, 80) with size 840x640
            ' before RoundBox.
            total_rec.Inflate(20, 20)
            total_rec = RoundBox(total_rec, tilesize)

            Dim all_tiles As New List(Of GH_ImageTile)
            ' The loops end when the remaining width or height is used up, not at
            ' Integer.MaxValue. With total_rec.X = -40, width 2160 and tile width 1000, columns
            ' start at -40, 960 and 1960 with widths 1000, 1000 and 160. The next start, 2960,
            ' gives a negative width and ends the loop.
            For ic As Integer = 0 To Integer.MaxValue
                Dim x0 As Integer = total_rec.X + ic * tilesize.Width
                Dim w As Integer = Math.Min(tilesize.Width, total_rec.Right - x0)
                If w <= 0 Then Exit For

                For ir As Integer = 0 To Integer.MaxValue
                    Dim y0 As Integer = total_rec.Y + ir * tilesize.Height
                    Dim h As Integer = Math.Min(tilesize.Height, total_rec.Bottom - y0)
                    If h <= 0 Then Exit For

                    ' Each tile viewport is a copy of the canvas viewport, given the tile's size,
                    ' the export zoom and a translation of minus the tile origin (x0, y0). That
                    ' origin is measured in the zoomed coordinates computed above.
                    Dim tile_vp As New GH_Viewport(Viewport)
                    tile_vp.Width = w
                    tile_vp.Height = h
                    tile_vp.Zoom = zoom_factor
                    tile_vp.Tx = -x0
                    tile_vp.Ty = -y0
                    tile_vp.ComputeProjection()

                    Dim tile As Bitmap = GenerateHiResImage(tile_vp, backcolour)
                    ' A tile that could not be rendered is skipped, so callers find a gap at that
                    ' (column, row) rather than a placeholder.
                    If (tile Is Nothing) Then Continue For

                    all_tiles.Add(New GH_ImageTile(tile, New Point(ic, ir)))
                Next
            Next

            Return all_tiles
        End Function

        ''' <summary>
        ''' Pads the box so that its last partial column or row is not under 100 pixels, then rounds
        ''' each size up to a multiple of 10. Padding applies only when the box is larger than one
        ''' tile: a remainder r under 100 gets 50 pixels on both sides and becomes r + 100. Example
        ''' with 1000-pixel tiles: width 2050 gives r = 50, and Inflate makes it 2150 with X moved
        ''' 50 to the left.
        ''' </summary>
        Private Function RoundBox(ByVal box As Rectangle, ByVal tilesize As Size) As Rectangle
            Dim nx As Integer = tilesize.Width
            Dim ny As Integer = tilesize.Height

            If box.Width > nx Then
                Dim m As Integer = box.Width \ nx
                Dim r As Integer = box.Width - nx * m

                If r < 100 Then box.Inflate(50, 0)
            End If

            If box.Height > ny Then
                Dim m As Integer = box.Height \ ny
                Dim r As Integer = box.Height - ny * m

                If r < 100 Then box.Inflate(0, 50)
            End If

            ' The rounding always adds 1 to 10 pixels: 2150 becomes 2160, and 2153 also becomes
            ' 2160. Only Width and Height change, so X and Y keep their place.
            Dim countX As Integer = box.Width \ 10
            Dim countY As Integer = box.Height \ 10
            box.Width = (countX + 1) * 10
            box.Height = (countY + 1) * 10

            Return box
        End Function

        ''' <summary>
        ''' Renders only the middle ground for one viewport into a new 32-bit bitmap filled with bg.
        ''' The canvas's viewport and drawing surface are swapped for the tile's during the call.
        ''' The Finally block restores the viewport and calls Regen, which builds a new screen
        ''' buffer. An exception shows a message box, and the canvas is still restored.
        ''' </summary>
        Public Function GenerateHiResImage(ByVal vp As GH_Viewport, ByVal bg As Color) As Bitmap
            Dim myvp As GH_Viewport = Viewport

            Dim output As Bitmap

            ' Swapped in before drawing, so code that reads this canvas's Viewport or Graphics
            ' during the middle-ground pass sees the tile's values.
            m_Viewport = vp
            output = Nothing

            ' Dropping the buffer references makes the Paint handler return early while the export
            ' runs, and makes the Regen in Finally create a fresh buffer.
            m_Buffer = Nothing
            m_BufferGraphics = Nothing
            m_Graphics = Nothing

            Try
                output = New Bitmap(vp.Width, vp.Height, Imaging.PixelFormat.Format32bppArgb)

                m_Graphics = Graphics.FromImage(output)
                m_Graphics.Clear(bg)

                ' The projection is applied to the bitmap graphics, so objects drawn in canvas
                ' coordinates are placed by the tile's zoom and translation.
                vp.ComputeProjection()
                vp.ApplyProjection(m_Graphics)

                ' No background stage and no widgets run here; the bitmap keeps bg wherever no
                ' object is painted.
                If Not Regen_DrawMiddleGround() Then Return Nothing

                m_Graphics.Flush()
                m_Graphics.Dispose()
                m_Graphics = Nothing
            Catch ex As Exception
                MsgBox("An exception was thrown inside the drawing pipeline:" + ASSERT_Util.lf + "Source: " + ex.Source + ASSERT_Util.lf + "Type: " + ex.Message, MsgBoxStyle.OkOnly, "Grasshopper display error")
            Finally
                ' Runs after success, early return and exception alike, so the screen viewport is
                ' always put back.
                m_Viewport = myvp
                m_Graphics = Nothing

                Regen() 'resets the canvas to its original state
            End Try

            Return output
        End Function

#End Region

#Region "Event handlers"

        ''' <summary>
        ''' Key presses go first to the active interaction, then the active widget, then the active
        ''' object. The first of them that exists and answers Ignore, Capture, Release or Handled
        ''' stops the chain. Unclaimed keys matter only with Alt held and a document open.
        ''' </summary>
        Private Sub Canvas_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
            Try
                If (e.KeyCode = Keys.ShiftKey OrElse e.KeyCode = Keys.ControlKey OrElse e.KeyCode = Keys.Menu) Then RaiseEvent ModifiersChanged(Me, EventArgs.Empty)
                If (KeyDown_Interaction(e)) Then Return
                If (KeyDown_ActiveWidget(e)) Then Return
                If (KeyDown_ActiveObject(e)) Then Return

                'When no objects selected, move all objects
                If (Document IsNot Nothing) Then
                    ' Alt with an arrow key moves only the selected objects. The step is 1 unit, 5
                    ' with Control, 10 with Shift and 20 with both; for example
                    ' Alt+Control+Shift+Left moves by (-20, 0).
                    If (e.Alt) Then
                        Dim key_val As Integer = 1
                        If (e.Control And e.Shift) Then
                            key_val = 20
                        ElseIf (e.Control) Then
                            key_val = 5
                        ElseIf (e.Shift) Then
                            key_val = 10
                        End If

                        Select Case e.KeyCode
                            Case Keys.Up
                                NudgeSelection(New Size(0, -key_val))
                                Regen()
                            Case Keys.Down
                                NudgeSelection(New Size(0, key_val))
                                Regen()
                            Case Keys.Left
                                NudgeSelection(New Size(-key_val, 0))
                                Regen()
                            Case Keys.Right
                                NudgeSelection(New Size(key_val, 0))
                                Regen()
                            Case Else
                                'Do nothing!
                        End Select
                    End If
                End If

            Catch ex As Exception
                ASSERT(New Guid("{B060A308-E70E-4211-BC80-3C1789408CD9}"), "An error occured during GH_Canvas::KeyDown()." + ASSERT_Util.lf + ex.Message + ASSERT_Util.lf + ASSERT_Util.lf + "Please send a copy of the Grasshopper log to the developer:" + ASSERT_Util.lf + "support@software.example")
            End Try
        End Sub

        ''' <summary>Moves the selected objects by an offset in canvas units.</summary>
        Private Sub NudgeSelection(ByVal offset As Size)
            ' Each selected object's pivot is offset and its layout expired, so its bounds are
            ' recomputed on the next draw. The document is marked modified once per call, and the
            ' caller regenerates the canvas.
            For Each obj As IGH_DocumentObject In Document.SelectedObjects()
                obj.Attributes.Pivot = PointF.Add(obj.Attributes.Pivot, offset)
                obj.Attributes.ExpireLayout()
            Next
            Document.Modified()
        End Sub

        ''' <summary>
        ''' Ignore and Capture keep the interaction and consume the key. Release and Handled also
        ''' consume it, and end the interaction through the setter, which destroys it and
        ''' regenerates. Any other response reaches End Function and returns False, so the key moves
        ''' on down the chain.
        ''' </summary>
        Private Function KeyDown_Interaction(ByVal e As KeyEventArgs) As Boolean
            If (ActiveInteraction Is Nothing) Then Return False

            Select Case (ActiveInteraction.RespondToKeyDown(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    ActiveInteraction = Nothing
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' Same rule as KeyDown_Interaction, applied to the active widget. Clearing it does not
        ''' remove it from m_Widgets.
        ''' </summary>
        Private Function KeyDown_ActiveWidget(ByVal e As KeyEventArgs) As Boolean
            If (ActiveWidget Is Nothing) Then Return False

            Select Case (ActiveWidget.RespondToKeyDown(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    ActiveWidget = Nothing
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' Same rule for the active object; clearing only drops the reference.
        ''' </summary>
        Private Function KeyDown_ActiveObject(ByVal e As KeyEventArgs) As Boolean
            If (ActiveObject Is Nothing) Then Return False

            Select Case (ActiveObject.RespondToKeyDown(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    ActiveObject = Nothing
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' Key releases follow the same chain as key presses, but there is no default behaviour
        ''' after it.
        ''' </summary>
        Private Sub Canvas_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp
            Try
                If (e.KeyCode = Keys.ShiftKey OrElse e.KeyCode = Keys.ControlKey OrElse e.KeyCode = Keys.Menu) Then RaiseEvent ModifiersChanged(Me, EventArgs.Empty)
                If (KeyUp_Interaction(e)) Then Return
                If (KeyUp_ActiveWidget(e)) Then Return
                If (KeyUp_ActiveObject(e)) Then Return
            Catch ex As Exception
                ASSERT(New Guid("{B18D9669-F22F-41df-98C1-F2228764747D}"), "An error occured during GH_Canvas::KeyUp()." + ASSERT_Util.lf + ex.Message + ASSERT_Util.lf + ASSERT_Util.lf + "Please send a copy of the Grasshopper log to the developer:" + ASSERT_Util.lf + "support@software.example")
            End Try
        End Sub

        ''' <summary>
        ''' Same response rule as KeyDown_Interaction, for key releases.
        ''' </summary>
        Private Function KeyUp_Interaction(ByVal e As KeyEventArgs) As Boolean
            If (ActiveInteraction Is Nothing) Then Return False

            Select Case (ActiveInteraction.RespondToKeyUp(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    ActiveInteraction = Nothing
                    Return True
            End Select
        End Function

        Private Function KeyUp_ActiveWidget(ByVal e As KeyEventArgs) As Boolean
            If (ActiveWidget Is Nothing) Then Return False

            Select Case (ActiveWidget.RespondToKeyUp(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    ActiveWidget = Nothing
                    Return True
            End Select
        End Function

        Private Function KeyUp_ActiveObject(ByVal e As KeyEventArgs) As Boolean
            If (ActiveObject Is Nothing) Then Return False

            Select Case (ActiveObject.RespondToKeyUp(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    ActiveObject = Nothing
                    Return True
            End Select
        End Function

        Private Sub Canvas_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseLeave
            Try
            Catch ex As Exception
                ASSERT(New Guid("{7592AED7-0513-45e2-95D6-0B14507EB7DA}"), "An error occured during GH_Canvas::MouseLeave()." + ASSERT_Util.lf + ex.Message + ASSERT_Util.lf + ASSERT_Util.lf + "Please send a copy of the Grasshopper log to the developer:" + ASSERT_Util.lf + "support@software.example")
            End Try
        End Sub

        ''' <summary>
        ''' Sets the cursor effect while data is dragged over the canvas. Text is accepted only when
        ''' it parses as a Guid and the component server can emit an object for it; a Guid with no
        ''' object gets None straight away. Text that is not a Guid throws, the exception is
        ''' ignored, and the file data is checked next. A non-empty file list gets Copy, anything
        ''' else None.
        ''' </summary>
        Private Sub Canvas_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragEnter
            If (e.Data.GetDataPresent(DataFormats.Text)) Then
                Try
                    Dim src As String = e.Data.GetData(DataFormats.Text)
                    Dim uuid As New Guid(src)
                    ' The emitted object only decides the effect and is not kept; DragDrop emits
                    ' its own instance.
                    Dim obj As IGH_DocumentObject = Instances.ComponentServer.EmitObject(uuid)

                    If (obj Is Nothing) Then
                        e.Effect = DragDropEffects.None
                    Else
                        e.Effect = DragDropEffects.Copy
                    End If

                    Return
                Catch ex As Exception

                End Try
            End If

            If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
                Try
                    Dim src() As String = e.Data.GetData(DataFormats.FileDrop)

                    If (src.Length = 0) Then GoTo neg_effect
                    e.Effect = DragDropEffects.Copy

                    Return
                Catch ex As Exception

                End Try
            End If

neg_effect:
            e.Effect = DragDropEffects.None
        End Sub

        ''' <summary>
        ''' Default drop behaviour accepts both text (to spawn a new object)
        ''' and filenames (to open the file).
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub Canvas_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles Me.DragDrop
            ' A Guid dropped as text creates that object centred on the drop point. The event's
            ' screen coordinates become client and then canvas coordinates before the object is
            ' added with bUpdate True. Text that is not a Guid throws and is reported through
            ' ASSERT.
            If (e.Data.GetDataPresent(DataFormats.Text)) Then
                Try
                    Dim sData As String = e.Data.GetData(DataFormats.Text)
                    Dim uuid As New Guid(sData)

                    'Figure out where the drop was made
                    Dim canvas_loc As Point = PointToClient(New Point(e.X, e.Y))
                    Dim canvas_vec As PointF = m_Viewport.UnprojectPoint(canvas_loc)

                    'Create an instance of the object...
                    InstantiateNewObject(uuid, canvas_vec, True)
                    Regen()
                Catch ex As Exception
                    ASSERT(New Guid("{C4B2852E-26A5-4bca-9204-76C344A21EA8}"), "An error occured during GH_Canvas::DragDrop()." + ASSERT_Util.lf + ex.Message + ASSERT_Util.lf + ASSERT_Util.lf + "Please send a copy of the Grasshopper log to the developer:" + ASSERT_Util.lf + "support@software.example")
                End Try
            End If

            ' A single file other than .gh or .ghx (the extension is compared in lower case) is
            ' offered to the object under the cursor, then to the image and file-reader handling,
            ' and otherwise produces a message. A single .gh or .ghx file, or any drop of several
            ' files, goes to the options dialog. Exceptions in this branch are swallowed without a
            ' message.
            If (e.Data.GetDataPresent(DataFormats.FileDrop)) Then
                Try
                    Dim srcs() As String = e.Data.GetData(DataFormats.FileDrop)

                    If (srcs.Length = 0) Then Return

                    'Only one file was dragged onto the canvas
                    If (srcs.Length = 1) Then

                        'In case of a single GH / GHX, always ask how to proceed
                        Dim extension As String = System.IO.Path.GetExtension(srcs(0)).ToLowerInvariant()
                        Select Case (extension)
                            Case ".gh", ".ghx"
                                GoTo AlwaysAskUser
                        End Select

                        If (HandleObjectDropTarget(srcs(0))) Then Return
                        If (HandleSpecialDropTarget(srcs(0))) Then Return

                        MessageBox.Show("I have no idea what you want me to do.", "File Drop confusion", MessageBoxButtons.OK, MessageBoxIcon.Information)
                        Return
                    End If

AlwaysAskUser:
                    Dim dlgAction As New GH_FileDragDropOptions()
                    GH_WindowsFormUtil.CenterFormOnCursor(dlgAction, True)
                    Dim rc As DialogResult = dlgAction.ShowDialog()
                    If (rc <> Windows.Forms.DialogResult.OK) Then Return

                    Select Case (dlgAction.FileOption)
                        Case GH_FileDragDropOptions.FileDragDropOption.Open
                            Canvas_DragDrop_OpenFiles(srcs)
                        Case GH_FileDragDropOptions.FileDragDropOption.Merge
                            Canvas_DragDrop_MergeFiles(srcs)
                        Case GH_FileDragDropOptions.FileDragDropOption.Reference
                            ASSERT(New Guid("{5EE24677-9409-43c4-9F10-D547ADC65326}"), "Reference option is not yet available.")
                        Case GH_FileDragDropOptions.FileDragDropOption.Examine
                            Canvas_DragDrop_ExamineFiles(srcs)
                    End Select
                Catch ex As Exception
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Hands the file to the object under the cursor when it implements IGH_FileDropTarget and
        ''' accepts the file; HandleDrop's return value becomes the result. The cursor position is
        ''' read at call time, not taken from the drop event.
        ''' </summary>
        Private Function HandleObjectDropTarget(ByVal file_path As String) As Boolean
            Dim def = Document
            If (def Is Nothing) Then Return False

            Dim canvas_vec As PointF = Viewport.UnprojectPoint(PointToClient(Windows.Forms.Cursor.Position))
            Dim attr As IGH_Attributes = def.FindAttribute(canvas_vec, False)
            If (attr Is Nothing) Then Return False

            Dim parent As IGH_DocumentObject = attr.DocObject
            If (TypeOf parent Is IGH_FileDropTarget) Then
                Dim ft As IGH_FileDropTarget = parent

                If (ft.AcceptableFile(file_path)) Then Return ft.HandleDrop(file_path, canvas_vec)
            End If

            Return False
        End Function

        ''' <summary>
        ''' Places a GH_ImageSampler for a dropped image (bmp, png, gif, jpg or jpeg, any case), or
        ''' a GH_ReadFileComponent for a file that component accepts, at the cursor. Both are added
        ''' without an update and then get ExpireSolution(True). An image that fails to load shows
        ''' an error and still returns True, so the caller skips its fallback message. Other
        ''' exceptions and unsupported files return False.
        ''' </summary>
        Private Function HandleSpecialDropTarget(ByVal filename As String) As Boolean
            Try
                Dim src_point As PointF = PointToClient(Cursor.Position)
                Dim canvasVector As PointF = m_Viewport.UnprojectPoint(src_point)
                Dim xt As String = System.IO.Path.GetExtension(filename)

                'Determine whether the file is understood by the image loading code
                If (xt.Equals(".bmp", StringComparison.OrdinalIgnoreCase)) Then GoTo load_image
                If (xt.Equals(".png", StringComparison.OrdinalIgnoreCase)) Then GoTo load_image
                If (xt.Equals(".gif", StringComparison.OrdinalIgnoreCase)) Then GoTo load_image
                If (xt.Equals(".jpg", StringComparison.OrdinalIgnoreCase)) Then GoTo load_image
                If (xt.Equals(".jpeg", StringComparison.OrdinalIgnoreCase)) Then GoTo load_image
                GoTo check_mesh_data

load_image:
                Dim img_sampler As GH_ImageSampler = Nothing
                Try
                    img_sampler = New GH_ImageSampler(filename)
                Catch ex As System.Exception
                    MessageBox.Show("Image could not be loaded. Are you certain it is not corrupt?", "Image loading error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return True
                End Try

                InstantiateNewObject(img_sampler, canvasVector, False)
                img_sampler.ExpireSolution(True)
                Return True

check_mesh_data:
                ' Files that are not images jump straight here.
                If (GH_ReadFileComponent.IsAcceptableFileFormat(filename)) Then
                    Dim read_comp As New GH_ReadFileComponent(filename)
                    InstantiateNewObject(read_comp, canvasVector, False)
                    read_comp.ExpireSolution(True)
                    Return True
                End If

            Catch ex As Exception
            End Try

            Return False
        End Function

        ''' <summary>
        ''' Opens each file as its own document and makes it the canvas document, so after the loop
        ''' the last file that opened is the one shown. Files that fail to open or that throw are
        ''' skipped silently. A solution for the shown document and one canvas redraw follow the
        ''' loop.
        ''' </summary>
        Private Sub Canvas_DragDrop_OpenFiles(ByVal filepaths() As String)
            For Each path As String In filepaths
                Try
                    Dim io As New GH_DocumentIO()
                    If (Not io.Open(path)) Then Continue For
                    Instances.DocumentServer.AddDocument(io.Document)
                    Document = io.Document
                    Document.IsModified = False
                Catch ex As Exception
                End Try
            Next
            If (IsDocument) Then Document.NewSolution(True)
            Instances.RedrawCanvas()
        End Sub

        ''' <summary>
        ''' Merges every file into the current document, creating a new document first if there is
        ''' none. Files that fail to open are skipped. Here the redraw comes before the new
        ''' solution, the reverse of the open path.
        ''' </summary>
        Private Sub Canvas_DragDrop_MergeFiles(ByVal filepaths() As String)
            If (Not IsDocument) Then Document = Instances.DocumentServer.AddNewDocument()
            For Each path As String In filepaths
                Try
                    Dim io As New GH_DocumentIO()
                    If (Not io.Open(path)) Then Continue For
                    Document.MergeDocument(io.Document)
                Catch ex As Exception
                End Try
            Next
            Instances.RedrawCanvas()
            If (IsDocument) Then Document.NewSolution(True)
        End Sub

        Private Sub Canvas_DragDrop_ExamineFiles(ByVal filepaths() As String)
            ' EnableSolutions is a shared flag, not a per-document setting. While it is off,
            ' Regen_DrawWidgets adds the red frame and lock icon.
            GH_Document.EnableSolutions = False
            Canvas_DragDrop_OpenFiles(filepaths)
        End Sub

        Private Sub GH_Canvas_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseWheel
            Try
                ' The wrapped event carries both control and canvas positions for DollyZoom, and
                ' the canvas regenerates after every wheel step.
                Dim ev As New GH_CanvasMouseEvent(m_Viewport, e)
                m_Viewport.DollyZoom(ev)
                Regen()
            Catch ex As Exception
                ASSERT(New Guid("{2B0FB0EC-4EAF-4936-B8AA-D240EA2817F5}"), "An error occured during GH_Canvas::MouseWheel()." + ASSERT_Util.lf + ex.Message + ASSERT_Util.lf + ASSERT_Util.lf + "Please send a copy of the Grasshopper log to the developer:" + ASSERT_Util.lf + "support@software.example")
            End Try
        End Sub

        Public Function InstantiateNewObject(ByVal uuid As Guid, ByVal at As PointF, ByVal bUpdate As Boolean) As Boolean
            ' The component server emits a new instance for the Guid; when it returns Nothing, the
            ' overload below returns False.
            Return InstantiateNewObject(Instances.ComponentServer.EmitObject(uuid), at, bUpdate)
        End Function

        ''' <summary>
        ''' Places the object like the overload without a code, after handing the init code to an
        ''' object that takes one.
        ''' </summary>
        Public Function InstantiateNewObject(ByVal obj As IGH_DocumentObject, ByVal initCode As String, ByVal at As PointF, ByVal bUpdate As Boolean) As Boolean
            If (TypeOf obj Is IGH_InitCodeAware) Then DirectCast(obj, IGH_InitCodeAware).SetInitCode(initCode)
            Return InstantiateNewObject(obj, at, bUpdate)
        End Function

        ''' <summary>
        ''' Adds obj centred on the canvas point at. Attributes are created when missing, and a new
        ''' document is made when the canvas has none. Returns True once the object is added. A null
        ''' object gives False, and a swallowed exception ends the function without a Return, which
        ''' also gives False.
        ''' </summary>
        Public Function InstantiateNewObject(ByVal obj As IGH_DocumentObject, ByVal at As PointF, ByVal bUpdate As Boolean) As Boolean
            Try
                If (obj Is Nothing) Then Return False
                If (obj.Attributes Is Nothing) Then
                    obj.CreateAttributes()
                End If

                ' Without a document a new one is made for this canvas first.
                If (Not IsDocument) Then Document = Instances.DocumentServer.AddNewDocument()

                ' First estimate: put the pivot half a bounding box up and left of the point,
                ' using the bounds from before layout, then run the layout to get the real bounds.
                obj.Attributes.Pivot = New PointF(at.X - (0.5F * obj.Attributes.Bounds.Width), at.Y - (0.5F * obj.Attributes.Bounds.Height))
                obj.Attributes.ExpireLayout()
                obj.Attributes.PerformLayout()

                ' The bounds need not be centred on the pivot, so the object is shifted until its
                ' bounds are centred on the drop point.
                Dim bbox As RectangleF = obj.Attributes.Bounds
                ' Example: at = (100, 100) with bounds after layout from (60, 90) to (140, 130)
                ' gives centre (100, 110). The pivot then moves by (0, -10) and the layout is
                ' expired for the new position.
                Dim offset_x As Single = at.X - (0.5F * (bbox.Left + bbox.Right))
                Dim offset_y As Single = at.Y - (0.5F * (bbox.Top + bbox.Bottom))
                obj.Attributes.Pivot += New SizeF(offset_x, offset_y)
                obj.Attributes.ExpireLayout()

                ' The object is added only after it is placed, with bUpdate passed through to
                ' AddObject; its ComponentGuid then extends the history in Instances.MarkovChain.
                Document.AddObject(obj, bUpdate)
                Instances.MarkovChain.ExtendHistory(obj.ComponentGuid)
                Return True
            Catch ex As Exception
            End Try
        End Function

        ''' <summary>
        ''' Selects the top-level object at a canvas point: Shift adds it, Control removes it, and a
        ''' plain click selects only it. A plain click on empty canvas clears the selection.
        ''' Returns whether the selection changed.
        ''' </summary>
        Private Function SelectAt(ByVal pt As PointF, ByVal shift As Boolean, ByVal ctrl As Boolean) As Boolean
            Dim attr As IGH_Attributes = Document.FindAttribute(pt, True)
            Dim changed As Boolean = False
            If (attr Is Nothing) Then
                If (shift OrElse ctrl) Then Return False
            ElseIf (shift) Then
                changed = Not attr.Selected
                attr.Selected = True
                Return changed
            ElseIf (ctrl) Then
                changed = attr.Selected
                attr.Selected = False
                Return changed
            ElseIf (attr.Selected) Then
                ' A click on a selected object keeps the selection, so the whole set can be dragged.
                Return False
            End If
            ' A plain click on an unselected object, or on empty canvas, reaches this loop. Each
            ' object's Selected becomes whether its attributes are the hit ones, so only the hit
            ' object stays selected, or none. Objects without attributes are skipped, and changed
            ' is set only by real flips, so a click that alters nothing causes no Regen.
            For Each obj As IGH_DocumentObject In Document.Objects
                If (obj.Attributes Is Nothing) Then Continue For
                Dim want As Boolean = (obj.Attributes Is attr)
                If (obj.Attributes.Selected <> want) Then
                    obj.Attributes.Selected = want
                    changed = True
                End If
            Next
            Return changed
        End Function

        ''' <summary>
        ''' The mouse-down is first reported through RaiseDocumentObjectMouseDown. It then goes, in
        ''' order, to the active interaction, the active widget, the active object, the visible
        ''' widgets, the object under the cursor, and finally the default behaviour; the first step
        ''' that returns True ends it.
        ''' </summary>
        Private Sub GH_Canvas_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
            Try
                Dim evT As New GH_CanvasMouseEvent(Me.Viewport, e)
                RaiseDocumentObjectMouseDown(evT)

                If (MouseDown_Interaction(evT)) Then Return
                If (MouseDown_ActiveWidget(evT)) Then Return
                If (MouseDown_ActiveObject(evT)) Then Return
                If (MouseDown_InactiveWidget(evT)) Then Return
                If (MouseDown_InactiveObject(evT)) Then Return
                MouseDown_DefaultBehaviour(evT)
            Catch ex As Exception
                ASSERT(New Guid("{24484A5E-F272-48bb-A431-150DBDCA91FC}"), "An error occured during GH_Canvas::MouseDown()." + ASSERT_Util.lf + ex.Message + ASSERT_Util.lf + ASSERT_Util.lf + "Please send a copy of the Grasshopper log to the developer:" + ASSERT_Util.lf + "support@software.example")
            End Try
        End Sub

        ''' <summary>
        ''' Ignore and Capture consume the click. Release or Handled always clear the interaction,
        ''' but IsActive, read before clearing, decides whether the click is consumed. When IsActive
        ''' is False the same click goes on down the chain and can start something new.
        ''' </summary>
        Private Function MouseDown_Interaction(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (m_Interaction Is Nothing) Then Return False

            Select Case (m_Interaction.RespondToMouseDown(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    If (ActiveInteraction.IsActive) Then
                        ActiveInteraction = Nothing
                        Return True
                    Else
                        ActiveInteraction = Nothing
                        Return False
                    End If
            End Select
        End Function

        ''' <summary>
        ''' Same rule as the key handlers; responses outside the four known values return False.
        ''' </summary>
        Private Function MouseDown_ActiveWidget(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (ActiveWidget Is Nothing) Then Return False

            Select Case (ActiveWidget.RespondToMouseDown(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    ActiveWidget = Nothing
                    Return True
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Offers the click to each visible widget in list order without a hit test of its own, so
        ''' each widget decides from the event whether it was hit. The first Capture becomes the
        ''' active widget. Release or Handled consume the click without keeping the widget, and
        ''' Ignore moves on to the next widget.
        ''' </summary>
        Private Function MouseDown_InactiveWidget(ByVal e As GH_CanvasMouseEvent) As Boolean
            For Each w As IGH_Widget In m_Widgets
                If (Not w.Visible) Then Continue For

                Select Case (w.RespondToMouseDown(Me, e))
                    Case GH_ObjectResponse.Ignore
                        'Continue and do nothing, a widget did not want to claim the mouse-down event
                    Case GH_ObjectResponse.Capture
                        ActiveWidget = w
                        Return True
                    Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                        Return True
                End Select
            Next

            Return False
        End Function

        Private Function MouseDown_ActiveObject(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (ActiveObject Is Nothing) Then Return False

            ' Same rule as the active widget, for object attributes.
            Select Case (ActiveObject.RespondToMouseDown(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    ActiveObject = Nothing
                    Return True
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Hit-tests the document at the canvas location. An object that ignores the click lets it
        ''' fall through to the default behaviour. Capture makes its attributes the active object,
        ''' so later events go to them first.
        ''' </summary>
        Private Function MouseDown_InactiveObject(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (Not IsDocument) Then Return False

            Dim attr As IGH_Attributes = Document.FindAttribute(e.CanvasLocation, False)
            If (attr Is Nothing) Then Return False

            Select Case (attr.RespondToMouseDown(Me, e))
                Case GH_ObjectResponse.Ignore
                    Return False
                Case GH_ObjectResponse.Capture
                    ActiveObject = attr
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    Return True
            End Select

            Return False
        End Function

        Private Function MouseDown_DefaultBehaviour(ByVal e As GH_CanvasMouseEvent) As Boolean
            Select Case (e.Button)
                ' Right button: exactly Control alone starts a zoom interaction; any other
                ' modifier state, including none, starts panning.
                Case Windows.Forms.MouseButtons.Right
                    If Windows.Forms.Control.ModifierKeys = Windows.Forms.Keys.Control Then
                        'Handle right-click + ctrl to ctrl-zoom
                        ActiveInteraction = New GH_ZoomInteraction(Me, e)
                    Else
                        ActiveInteraction = New GH_PanInteraction(Me, e)
                    End If

                Case Windows.Forms.MouseButtons.Left
                    ' Left button with a document: the selection is updated first, unless Alt
                    ' alone is held, which skips straight to dragging. Whether a grip and a body
                    ' were hit then decides between a wire, a drag and a window selection.
                    If (IsDocument) Then
                        Dim shift As Boolean = ((Windows.Forms.Control.ModifierKeys And Windows.Forms.Keys.Shift) = Keys.Shift)
                        Dim ctrl As Boolean = ((Windows.Forms.Control.ModifierKeys And Windows.Forms.Keys.Control) = Keys.Control)
                        ' ModifierKeys is compared for equality, so Alt combined with Shift or
                        ' Control still updates the selection.
                        If (Windows.Forms.Control.ModifierKeys = Windows.Forms.Keys.Alt) Then GoTo drag_behaviour

                        If (SelectAt(e.CanvasLocation, shift, ctrl)) Then
                            Regen()
                            Instances.RedrawAll()
                        End If

drag_behaviour:
                        Dim attr_body As IGH_Attributes = Document.FindAttribute(e.CanvasLocation, False)
                        Dim attr_grip As IGH_Attributes = Document.FindAttributeByGrip(e.CanvasLocation, False, True, True)

                        If (attr_body IsNot Nothing) Then
                            ' A click that hits both the body and a grip of the same object
                            ' starts a wire rather than a drag.
                            If (attr_grip IsNot Nothing AndAlso attr_grip.GetTopLevel Is attr_body.GetTopLevel) Then
                                ActiveInteraction = New GH_WireInteraction(Me, e, attr_grip.DocObject)
                            Else
                                'Only allow object dragging if we have objects that can actually be dragged
                                Dim drag_int As New GH_DragInteraction(Me, e)
                                ' When the drag interaction finds nothing to move it is discarded
                                ' and False is returned. No interaction starts, but any selection
                                ' change made above stays.
                                If (drag_int.AttributeCount = 0) Then Return False
                                ActiveInteraction = drag_int
                            End If
                        ElseIf (attr_grip IsNot Nothing) Then
                            'If we clicked on a param grip, then clicking and dragging out a wire
                            ActiveInteraction = New GH_WireInteraction(Me, e, attr_grip.DocObject)
                        Else
                            ' Empty canvas: a window selection starts, after SelectAt has already
                            ' cleared the selection for a plain click.
                            ActiveInteraction = New GH_WindowSelectInteraction(Me, e)
                        End If
                    Else
                        ' Without a document a left click still starts a window selection.
                        ActiveInteraction = New GH_WindowSelectInteraction(Me, e)
                    End If
            End Select

            ' Other buttons, such as the middle one, start nothing yet still count as handled.
            Return True
        End Function

        ''' <summary>
        ''' Mouse-up skips the inactive widgets. If nothing claims it and the right button was
        ''' released over an object, that object's context menu is built and shown at the cursor.
        ''' </summary>
        Private Sub Canvas_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
            Try
                Dim evT As New GH_CanvasMouseEvent(Me.Viewport, e)

                If (MouseUp_Interaction(evT)) Then Return
                If (MouseUp_ActiveWidget(evT)) Then Return
                If (MouseUp_ActiveObject(evT)) Then Return
                If (MouseUp_InactiveObject(evT)) Then Return

                If (e.Button = Windows.Forms.MouseButtons.Right) Then
                    If (Not IsDocument) Then Return

                    Dim attr As IGH_Attributes = Document.FindAttribute(m_Viewport.UnprojectPoint(e.Location), False)
                    If (attr Is Nothing) Then Return

                    Dim strip As New System.Windows.Forms.ContextMenuStrip()
                    attr.DocObject.AppendMenuItems(strip)
                    ' Only objects that add items get a menu; an empty strip is not shown. Any
                    ' interaction still set is ended before the menu opens.
                    If (strip.Items.Count > 0) Then
                        If (ActiveInteraction IsNot Nothing) Then
                            ActiveInteraction.Destroy()
                            ActiveInteraction = Nothing
                        End If

                        strip.Show(Me, e.Location)
                    End If
                End If
            Catch ex As Exception
                ASSERT(New Guid("{87543B20-8BC8-4860-AAC4-6833AC6E8A08}"), "An error occured during GH_Canvas::MouseUp()." + ASSERT_Util.lf + ex.Message + ASSERT_Util.lf + ASSERT_Util.lf + "Please send a copy of the Grasshopper log to the developer:" + ASSERT_Util.lf + "support@software.example")
            End Try
        End Sub

        ''' <summary>
        ''' Same rule as MouseDown_Interaction. After a release, an interaction with IsActive False
        ''' lets the mouse-up go on to the object under the cursor and to the context-menu code.
        ''' </summary>
        Private Function MouseUp_Interaction(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (ActiveInteraction Is Nothing) Then Return False

            Select Case (ActiveInteraction.RespondToMouseUp(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    If (ActiveInteraction.IsActive) Then
                        ActiveInteraction = Nothing
                        Return True
                    Else
                        ActiveInteraction = Nothing
                        Return False
                    End If
            End Select
        End Function

        Private Function MouseUp_ActiveWidget(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (ActiveWidget Is Nothing) Then Return False

            Select Case (ActiveWidget.RespondToMouseUp(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    ActiveWidget = Nothing
                    Return True
            End Select

            Return False
        End Function

        Private Function MouseUp_ActiveObject(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (ActiveObject Is Nothing) Then Return False

            Select Case (ActiveObject.RespondToMouseUp(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    ActiveObject = Nothing
                    Return True
            End Select

            Return False
        End Function

        Private Function MouseUp_InactiveObject(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (Not IsDocument) Then Return False

            Dim attr As IGH_Attributes = Document.FindAttribute(e.CanvasLocation, False)
            If (attr Is Nothing) Then Return False

            Select Case (attr.RespondToMouseUp(Me, e))
                Case GH_ObjectResponse.Ignore
                    Return False
                Case GH_ObjectResponse.Capture
                    ActiveObject = attr
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    Return True
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Declared WithEvents so that PopulateTooltip below is wired to it; the constructor sets
        ''' its Target to this canvas.
        ''' </summary>
        Protected WithEvents m_Tooltip As New GH_TooltipComponent()
        ''' <summary>
        ''' -1 means the value has not yet been read from the settings.
        ''' </summary>
        Protected m_TooltipDelay As Integer = -1

        ''' <summary>
        ''' Returns -1 in the designer. Otherwise the Canvas.TooltipDelay setting is read once, with
        ''' 350 as the default, and cached. A negative setting is reported as 0, and because the
        ''' field stays negative it is read again on each access.
        ''' </summary>
        Public ReadOnly Property TooltipDelay() As Integer
            Get
                If (Me.DesignMode) Then Return -1
                If (m_TooltipDelay < 0) Then m_TooltipDelay = Instances.Settings.GetValue("Canvas.TooltipDelay", 350)
                If (m_TooltipDelay < 0) Then Return 0
                Return m_TooltipDelay
            End Get
        End Property

        ''' <summary>
        ''' Suppressed while Alt alone is held or an interaction runs. The first visible widget with
        ''' tooltips enabled whose tooltip region holds the point sets up the tooltip. Only when no
        ''' widget takes it is the object under the point asked, with the same checks.
        ''' </summary>
        Private Sub m_Tooltip_PopulateTooltip(ByVal sender As Object, ByVal e As GH_TooltipDisplayEventArgs) Handles m_Tooltip.PopulateTooltip
            If (Control.ModifierKeys = Keys.Alt) Then Return
            If (IsActiveInteraction) Then Return
            Dim canvas_loc As PointF = Viewport.UnprojectPoint(e.Point)
            For Each w As IGH_Widget In m_Widgets
                If (Not w.Visible) Then Continue For
                If (Not w.TooltipEnabled) Then Continue For
                If (Not w.IsTooltipRegion(canvas_loc)) Then Continue For
                w.SetupTooltip(canvas_loc, e)
                Return
            Next
            If (Not IsDocument) Then Return
            Dim attr As IGH_Attributes = Document.FindAttribute(canvas_loc, False)
            If (attr Is Nothing) Then Return
            If (Not attr.TooltipEnabled) Then Return
            If (Not attr.IsTooltipRegion(canvas_loc)) Then Return
            attr.SetupTooltip(canvas_loc, e)
        End Sub


        ''' <summary>
        ''' Moves follow the mouse-down chain without a default behaviour. When nothing claims the
        ''' move the cursor is reset to the default arrow, so a cursor set during an earlier move
        ''' does not stay.
        ''' </summary>
        Private Sub Canvas_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
            Try
                Dim evT As New GH_CanvasMouseEvent(Me.Viewport, e)

                If (MouseMove_Interaction(evT)) Then Return
                If (MouseMove_ActiveWidget(evT)) Then Return
                If (MouseMove_ActiveObject(evT)) Then Return
                If (MouseMove_InactiveWidget(evT)) Then Return
                If (MouseMove_InactiveObject(evT)) Then Return

                If (Cursor <> Windows.Forms.Cursors.Default) Then Cursor = Windows.Forms.Cursors.Default

            Catch ex As Exception
                ASSERT(New Guid("{AE519D08-EA10-4548-A4B9-9D4F94C95339}"), "An error occured during GH_Canvas::MouseMove()." + ASSERT_Util.lf + ex.Message + ASSERT_Util.lf + ASSERT_Util.lf + "Please send a copy of the Grasshopper log to the developer:" + ASSERT_Util.lf + "support@software.example")
            End Try
        End Sub

        Private Function MouseMove_Interaction(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (ActiveInteraction Is Nothing) Then Return False

            ' Tested through ActiveInteraction but called through m_Interaction; both read the
            ' same field. The response rule is the one in MouseDown_Interaction.
            Select Case (m_Interaction.RespondToMouseMove(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    If (ActiveInteraction.IsActive) Then
                        ActiveInteraction = Nothing
                        Return True
                    Else
                        ActiveInteraction = Nothing
                        Return False
                    End If
            End Select
        End Function

        ''' <summary>
        ''' During a move Handled keeps the widget active; only Release clears it, unlike the click
        ''' handlers, where Handled clears too. Other responses reach End Function and return False.
        ''' </summary>
        Private Function MouseMove_ActiveWidget(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (ActiveWidget Is Nothing) Then Return False

            Select Case (ActiveWidget.RespondToMouseMove(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture, GH_ObjectResponse.Handled
                    Return True
                Case GH_ObjectResponse.Release
                    ActiveWidget = Nothing
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' Unlike mouse-down, widgets are first hit-tested with Contains on both the control and
        ''' the canvas location, so a move is offered only to widgets under the cursor.
        ''' </summary>
        Private Function MouseMove_InactiveWidget(ByVal e As GH_CanvasMouseEvent) As Boolean
            For Each w As IGH_Widget In m_Widgets
                If (Not w.Visible) Then Continue For
                If (Not w.Contains(e.ControlLocation, e.CanvasLocation)) Then Continue For

                Select Case (w.RespondToMouseMove(Me, e))
                    Case GH_ObjectResponse.Ignore
                        'Continue and do nothing, a widget did not want to claim the mouse-move event
                    Case GH_ObjectResponse.Capture
                        ActiveWidget = w
                        Return True
                    Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                        Return True
                End Select
            Next

            Return False
        End Function

        ''' <summary>
        ''' Handled keeps the object active here too; only Release clears it.
        ''' </summary>
        Private Function MouseMove_ActiveObject(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (ActiveObject Is Nothing) Then Return False

            Select Case (ActiveObject.RespondToMouseMove(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture, GH_ObjectResponse.Handled
                    Return True
                Case GH_ObjectResponse.Release
                    ActiveObject = Nothing
                    Return True
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Same hit test and response rule as MouseDown_InactiveObject.
        ''' </summary>
        Private Function MouseMove_InactiveObject(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (Not IsDocument) Then Return False

            Dim attr As IGH_Attributes = Document.FindAttribute(e.CanvasLocation, False)
            If (attr Is Nothing) Then Return False

            Select Case (attr.RespondToMouseMove(Me, e))
                Case GH_ObjectResponse.Ignore
                    Return False
                Case GH_ObjectResponse.Capture
                    ActiveObject = attr
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    Return True
            End Select

            Return False
        End Function

        ''' <summary>
        ''' Whether an object lies under the point is recorded before the chain runs. The component
        ''' search box opens only when that check found no object and nothing in the chain claimed
        ''' the double click.
        ''' </summary>
        Private Sub GH_Canvas_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDoubleClick
            Try
                Dim evT As New GH_CanvasMouseEvent(Me.Viewport, e)
                Dim attr_found As Boolean = False

                If (Document IsNot Nothing) Then
                    Dim attr As IGH_Attributes = Document.FindAttribute(evT.CanvasLocation, False)
                    attr_found = (attr IsNot Nothing)
                    attr = Nothing
                End If

                If (DoubleClick_Interaction(evT)) Then Return
                If (DoubleClick_ActiveWidget(evT)) Then Return
                If (DoubleClick_ActiveObject(evT)) Then Return
                If (DoubleClick_InactiveWidget(evT)) Then Return
                If (DoubleClick_InactiveObject(evT)) Then Return

                If (Not attr_found) Then ShowComponentSearchBox(PointToScreen(e.Location))
            Catch ex As Exception
                ASSERT(New Guid("{6460CCC4-EF70-4d24-B969-57E6714B6C1C}"), "An error occured during GH_Canvas::MouseDoubleClick()." + ASSERT_Util.lf + ex.Message + ASSERT_Util.lf + ASSERT_Util.lf + "Please send a copy of the Grasshopper log to the developer:" + ASSERT_Util.lf + "support@software.example")
            End Try
        End Sub

        ''' <summary>
        ''' An interaction that is no longer active is cleared at once, and the double click passes
        ''' on. Otherwise the same Release and Handled rule as the other interaction handlers
        ''' applies.
        ''' </summary>
        Private Function DoubleClick_Interaction(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (ActiveInteraction Is Nothing) Then Return False

            If (Not ActiveInteraction.IsActive) Then
                ActiveInteraction = Nothing
                Return False
            End If

            Select Case (m_Interaction.RespondToMouseDoubleClick(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    If (ActiveInteraction.IsActive) Then
                        ActiveInteraction = Nothing
                        Return True
                    Else
                        ActiveInteraction = Nothing
                        Return False
                    End If
            End Select
        End Function

        Private Function DoubleClick_ActiveWidget(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (ActiveWidget Is Nothing) Then Return False

            Select Case (ActiveWidget.RespondToMouseDoubleClick(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    ActiveWidget = Nothing
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' Hit-tests like the mouse-move version; when no widget claims the double click, the
        ''' function reaches End Function and returns False.
        ''' </summary>
        Private Function DoubleClick_InactiveWidget(ByVal e As GH_CanvasMouseEvent) As Boolean
            For Each w As IGH_Widget In m_Widgets
                If (Not w.Visible) Then Continue For
                If (Not w.Contains(e.ControlLocation, e.CanvasLocation)) Then Continue For

                Select Case (w.RespondToMouseDoubleClick(Me, e))
                    Case GH_ObjectResponse.Ignore
                        'Continue and do nothing, a widget did not want to claim the DoubleClick event
                    Case GH_ObjectResponse.Capture
                        ActiveWidget = w
                        Return True
                    Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                        Return True
                End Select
            Next
        End Function

        Private Function DoubleClick_ActiveObject(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (ActiveObject Is Nothing) Then Return False

            Select Case (ActiveObject.RespondToMouseDoubleClick(Me, e))
                Case GH_ObjectResponse.Ignore, GH_ObjectResponse.Capture
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    ActiveObject = Nothing
                    Return True
            End Select
        End Function

        ''' <summary>
        ''' Same hit test and response rule as the mouse-down version, for double clicks.
        ''' </summary>
        Private Function DoubleClick_InactiveObject(ByVal e As GH_CanvasMouseEvent) As Boolean
            If (Not IsDocument) Then Return False

            Dim attr As IGH_Attributes = Document.FindAttribute(e.CanvasLocation, False)
            If (attr Is Nothing) Then Return False

            Select Case (attr.RespondToMouseDoubleClick(Me, e))
                Case GH_ObjectResponse.Ignore
                    Return False
                Case GH_ObjectResponse.Capture
                    ActiveObject = attr
                    Return True
                Case GH_ObjectResponse.Release, GH_ObjectResponse.Handled
                    Return True
            End Select
        End Function

#Region "Component search"

        ''' <summary>
        ''' Shows the search box for a component instance at a screen point.
        ''' </summary>
        ''' <returns>True of the query box was created, false otherwise.</returns>
        Public Function ShowComponentSearchBox(ByVal at As Point) As Boolean
            If (IsDocument) Then
                Dim At_cl As Point = PointToClient(at)
                Dim At_cv As PointF = Viewport.UnprojectPoint(At_cl)
                ' Refuses to open when an object is found within 10 of the point; without a
                ' document it always opens.
                Dim AtObj As IGH_DocumentObject = Document.FindObject(At_cv, 10)
                If (AtObj IsNot Nothing) Then Return False
            End If

            ' The dialog is placed from the screen point and shown modeless, owned by the form
            ' that hosts this canvas.
            Dim sdlg As New GH_PopupSearchDialog()
            sdlg.BasePoint = at
            sdlg.Show(FindForm())

            Return True
        End Function

#End Region

#End Region

    End Class
End Namespace
