' Draws a component-style box on a canvas Graphics: a palette gradient or solid fill, an optional
' hatch, a black outer and white inner outline, centred or rotated text, connection grips and an
' icon. The geometry comes from m_Box. OuterPath and InnerPath build the outline paths lazily from
' m_Box, m_Radius and m_hexagon. The setters that change these values or the text call ClearCaches
' when the value changes. RenderToDevice calls the Internal_Render steps in their numbered order,
' so later layers paint over earlier ones. Several steps read G.Transform.Elements(0), the
' horizontal scale, to drop detail when the view is zoomed out.
Namespace Grasshopper.GUI.Canvas
    ''' <summary>
    ''' Implements an EH_UI_Box class so that programming objects may adhere to the Grasshopper color palette.
    ''' </summary>
    Partial Public Class EH_UI_Box

#Region " Members "
        ''' <summary>
        ''' Input grip centres, stored as absolute points; they do not move when Box changes later,
        ''' so they go stale unless cleared and re-added after a move or resize.
        ''' </summary>
        Private m_InputGrips As List(Of Point)
        Private m_OutputGrips As List(Of Point)
        Private m_Palette As EH_Box_Palette
        ''' <summary>
        ''' Height in pixels of the top highlight band of the gradient fill; FillBrushConstant
        ''' divides it by the box height.
        ''' </summary>
        Private m_Highlight As Single
        ''' <summary>
        ''' Corner radius of the outer outline; the inner outline uses one less.
        ''' </summary>
        Private m_Radius As Integer
        Private m_Box As Rectangle
        Private m_Font As Font
        Private m_Text As String
        Private m_Orientation As EH_Box_TextOrientation
        ''' <summary>
        ''' When True the outlines are hexagons and m_Radius is not used for them.
        ''' </summary>
        Private m_hexagon As Boolean

        ''' <summary>
        ''' Lazily built outline paths; Nothing means not yet built, and OuterPath and InnerPath
        ''' rebuild them on demand in that case.
        ''' </summary>
        Private cache_contour_outer As Drawing2D.GraphicsPath
        Private cache_contour_inner As Drawing2D.GraphicsPath
        ''' <summary>
        ''' Anchor for vertically oriented text; a NaN X means it is not yet computed, see TextPos.
        ''' </summary>
        Private cache_text_position As PointF
#End Region
#Region " Initializers "
        ''' <summary>
        ''' Constructor
        ''' </summary>
        Public Sub New(ByVal Box As RectangleF, ByVal Palette As EH_Box_Palette, ByVal Text As String, ByVal Font As Font, Optional ByVal Orientation As EH_Box_TextOrientation = EH_Box_TextOrientation.Horizontal, Optional ByVal HighlightSize As Single = 8.0F, Optional ByVal Radius As Integer = 3)
            ' Chains to the four-argument constructor for box, palette, highlight and radius, then
            ' stores the text fields, which that call does not take.
            Me.New(Box, Palette, HighlightSize, Radius)

            m_Text = Text
            m_Font = Font
            m_Orientation = Orientation
        End Sub
#End Region
#Region " Grip Controls "
        ''' <summary>
        ''' Returns the live list, so callers can add or remove points directly.
        ''' </summary>
        Public ReadOnly Property UpstreamGrips() As List(Of Point)
            Get
                Return m_InputGrips
            End Get
        End Property
        Public ReadOnly Property DownstreamGrips() As List(Of Point)
            Get
                Return m_OutputGrips
            End Get
        End Property
        Public Sub ClearGrips()
            ClearUpstreamGrips()
            ClearDownstreamGrips()
        End Sub
        Public Sub ClearUpstreamGrips()
            m_InputGrips.Clear()
        End Sub
        Public Sub ClearDownstreamGrips()
            m_OutputGrips.Clear()
        End Sub
        ''' <summary>
        ''' NaN coordinates are ignored rather than added. Convert.ToInt32 rounds half to even, so Y
        ''' = 12.5 gives 12 and 13.5 gives 14; an infinite value throws OverflowException.
        ''' </summary>
        Public Sub AddInputGrip(ByVal Y As Single)
            If Single.IsNaN(Y) Then Return
            AddInputGrip(New Point(m_Box.Left, System.Convert.ToInt32(Y)))
        End Sub
        Public Sub AddInputGrip(ByVal X As Single, ByVal Y As Single)
            If Single.IsNaN(X) Then Return
            If Single.IsNaN(Y) Then Return
            AddInputGrip(New Point(System.Convert.ToInt32(X), System.Convert.ToInt32(Y)))
        End Sub
        Public Sub AddInputGrip(ByVal P As Point)
            m_InputGrips.Add(P)
        End Sub
        ''' <summary>
        ''' Same as AddInputGrip(Y) but pinned to the right edge, m_Box.Right.
        ''' </summary>
        Public Sub AddOutputGrip(ByVal Y As Single)
            If Single.IsNaN(Y) Then Return
            AddOutputGrip(New Point(m_Box.Right, System.Convert.ToInt32(Y)))
        End Sub
        Public Sub AddOutputGrip(ByVal X As Single, ByVal Y As Single)
            If Single.IsNaN(X) Then Return
            If Single.IsNaN(Y) Then Return
            AddOutputGrip(New Point(System.Convert.ToInt32(X), System.Convert.ToInt32(Y)))
        End Sub
        Public Sub AddOutputGrip(ByVal P As Point)
            m_OutputGrips.Add(P)
        End Sub
#End Region
#Region " Properties "
        ''' <summary>
        ''' Palette and HighlightSize are read fresh on each render by FillBrushConstant, so their
        ''' setters need no cache reset.
        ''' </summary>
        Public Property Palette() As EH_Box_Palette
            Get
                Return m_Palette
            End Get
            Set(ByVal value As EH_Box_Palette)
                m_Palette = value
            End Set
        End Property
        Public Property HighlightSize() As Single
            Get
                Return m_Highlight
            End Get
            Set(ByVal value As Single)
                m_Highlight = value
            End Set
        End Property
        ''' <summary>
        ''' Only an actual change clears caches, so assigning the same radius again keeps the built
        ''' paths.
        ''' </summary>
        Public Property Radius() As Integer
            Get
                Return m_Radius
            End Get
            Set(ByVal value As Integer)
                If value <> m_Radius Then
                    m_Radius = value
                    ClearCaches()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Box drives the default grip X, the outline paths and the text layout; assigning an equal
        ''' rectangle keeps the caches.
        ''' </summary>
        Public Property Box() As Rectangle
            Get
                Return m_Box
            End Get
            Set(ByVal value As Rectangle)
                If value <> m_Box Then
                    m_Box = value
                    ClearCaches()
                End If
            End Set
        End Property
        ''' <summary>
        ''' Worked example: a box at (10,20) with size 30x40 gives centre (25,40); half-pixel
        ''' results are kept as floats.
        ''' </summary>
        Public ReadOnly Property Center() As PointF
            Get
                Dim P As PointF = New PointF(m_Box.Left + 0.5F * m_Box.Width, m_Box.Top + 0.5F * m_Box.Height)
                Return P
            End Get
        End Property
        ''' <summary>
        ''' Font and Hexagon clear caches on every assignment, even when the value is unchanged.
        ''' </summary>
        Public Property Font() As Font
            Get
                Return m_Font
            End Get
            Set(ByVal value As Font)
                m_Font = value
                ClearCaches()
            End Set
        End Property
        Public Property Text() As String
            Get
                Return m_Text
            End Get
            Set(ByVal value As String)
                If value = m_Text Then Return
                m_Text = value
                ClearCaches()
            End Set
        End Property
        Public Property TextOrientation() As EH_Box_TextOrientation
            Get
                Return m_Orientation
            End Get
            Set(ByVal value As EH_Box_TextOrientation)
                If value <> m_Orientation Then
                    m_Orientation = value
                    ClearCaches()
                End If
            End Set
        End Property
        Public Property Hexagon() As Boolean
            Get
                Return m_hexagon
            End Get
            Set(ByVal value As Boolean)
                m_hexagon = value
                ClearCaches()
            End Set
        End Property
#End Region
#Region " Cached Properties "
        ''' <summary>
        ''' The inner outline is the box shrunk by one pixel on each side, so it traces just inside
        ''' the black outer stroke. In the rounded case its radius is also one less, which keeps the
        ''' two corners concentric. Example: a 100x40 box at radius 3 gives an outer 100x40 r3 and
        ''' an inner 98x38 r2.
        ''' </summary>
        Protected Sub CacheOutlinePaths()
            If m_hexagon Then
                Dim oc = m_Box
                oc.Inflate(-1, -1)
                cache_contour_outer = CreateHexagon(m_Box, System.Math.PI / 3)
                cache_contour_inner = CreateHexagon(oc, System.Math.PI / 3)
            Else
                Dim oc = m_Box
                oc.Inflate(-1, -1)
                cache_contour_outer = CreateRoundedRectangle(m_Box, m_Radius)
                cache_contour_inner = CreateRoundedRectangle(oc, m_Radius - 1)
            End If
        End Sub
        ''' <summary>
        ''' Lazy getter: calls CacheTextLocation to compute the vertical-text anchor only while the
        ''' cached X is NaN.
        ''' </summary>
        Protected Function TextPos() As PointF
            If Single.IsNaN(cache_text_position.X) Then CacheTextLocation()
            Return cache_text_position
        End Function
        ''' <summary>
        ''' OuterPath and InnerPath share one builder, so asking for either one builds both.
        ''' </summary>
        Public Function OuterPath() As Drawing2D.GraphicsPath
            If cache_contour_outer Is Nothing Then CacheOutlinePaths()
            Return cache_contour_outer
        End Function
        Public Function InnerPath() As Drawing2D.GraphicsPath
            If cache_contour_inner Is Nothing Then CacheOutlinePaths()
            Return cache_contour_inner
        End Function
        ''' <summary>
        ''' Pen whose colour fades from opaque white at the top of m_Box to white at alpha 100 at
        ''' the bottom; the caller owns and disposes the returned pen.
        ''' </summary>
        Protected Function InnerContourPen() As Pen
            Dim TopShade As Drawing2D.LinearGradientBrush
            Dim BrushShade As Pen
            TopShade = New Drawing2D.LinearGradientBrush(m_Box, Color.FromArgb(255, 255, 255, 255), Color.FromArgb(100, 255, 255, 255), Drawing2D.LinearGradientMode.Vertical)
            BrushShade = New Pen(TopShade)
            TopShade.Dispose()
            Return BrushShade
        End Function
#End Region
#Region " Shape Constructors "
        ''' <summary>
        ''' Builds a closed outline whose corner arcs have diameter 2*Radius, clamped to the shorter
        ''' side. When the clamped diameter reaches the width, the shape becomes a vertical capsule
        ''' of two half-circles. When it reaches the height, it becomes a horizontal capsule, and
        ''' when it reaches both, a circle. Example: a 10x30 rectangle with Radius 8 gives Diam
        ''' min(16,10) = 10, which equals the width, so only top and bottom half-circles are added.
        ''' </summary>
        Public Shared Function CreateRoundedRectangle(ByVal Rec As Rectangle, ByVal Radius As Integer) As Drawing2D.GraphicsPath
            Dim Diam As Integer
            Dim xHorizontal, xVertical As Boolean
            Dim GP As Drawing2D.GraphicsPath

            Diam = 2 * Radius
            ' Sizes below 3 are raised to 3 so arcs never get a zero or negative extent; Rec is a
            ' structure passed ByVal, so the caller's rectangle is untouched.
            If Rec.Width < 3 Then Rec.Width = 3
            If Rec.Height < 3 Then Rec.Height = 3

            Diam = System.Math.Min(Diam, System.Math.Min(Rec.Width, Rec.Height))
            xHorizontal = (Diam >= Rec.Width)
            xVertical = (Diam >= Rec.Height)

            GP = New Drawing2D.GraphicsPath
            ' Both flags can only hold when width and height are equal, because Diam was clamped
            ' to the smaller of them; a 20x20 box with radius 12 becomes a circle.
            If xHorizontal AndAlso (xVertical <> False) Then
                GP.AddEllipse(Rec)
            ElseIf xHorizontal Then
                ' GDI+ angles run clockwise from the positive X axis, so 180 to 360 is the upper
                ' half and 0 to 180 the lower half; CloseAllFigures joins them with the straight
                ' sides.
                GP.AddArc(Rec.Left, Rec.Top, Diam, Diam, 180.0F, 180.0F)
                GP.AddArc(Rec.Left, Rec.Bottom - Diam, Diam, Diam, 0.0F, 180.0F)
            ElseIf xVertical Then
                ' 90 to 270 is the left half-circle and 270 to 450 the right one.
                GP.AddArc(Rec.Left, Rec.Top, Diam, Diam, 90.0F, 180.0F)
                GP.AddArc(Rec.Right - Diam, Rec.Top, Diam, Diam, 270.0F, 180.0F)
            Else
                ' Four quarter arcs run clockwise from the top-left; the path's connecting
                ' segments between consecutive arcs form the straight edges.
                GP.AddArc(Rec.Left, Rec.Top, Diam, Diam, 180.0F, 90.0F)
                GP.AddArc(Rec.Right - Diam, Rec.Top, Diam, Diam, 270.0F, 90.0F)
                GP.AddArc(Rec.Right - Diam, Rec.Bottom - Diam, Diam, Diam, 0.0F, 90.0F)
                GP.AddArc(Rec.Left, Rec.Bottom - Diam, Diam, Diam, 90.0F, 90.0F)
            End If
            GP.CloseAllFigures()
            Return GP
        End Function
        ''' <summary>
        ''' Floating-point twin of the Integer overload, with the same clamping and case choice, for
        ''' sub-pixel rectangles.
        ''' </summary>
        Public Shared Function CreateRoundedRectangle(ByVal Rec As RectangleF, ByVal Radius As Single) As Drawing2D.GraphicsPath
            Dim Diam As Single
            Dim xHorizontal, xVertical As Boolean
            Dim GP As Drawing2D.GraphicsPath

            Diam = 2.0F * Radius
            If Rec.Width < 3.0F Then Rec.Width = 3.0F
            If Rec.Height < 3.0F Then Rec.Height = 3.0F

            Diam = System.Math.Min(Diam, System.Math.Min(Rec.Width, Rec.Height))
            xHorizontal = (Diam >= Rec.Width)
            xVertical = (Diam >= Rec.Height)

            GP = New Drawing2D.GraphicsPath
            If xHorizontal AndAlso (xVertical <> False) Then
                GP.AddEllipse(Rec)
            ElseIf xHorizontal Then
                GP.AddArc(Rec.Left, Rec.Top, Diam, Diam, 180.0F, 180.0F)
                GP.AddArc(Rec.Left, Rec.Bottom - Diam, Diam, Diam, 0.0F, 180.0F)
            ElseIf xVertical Then
                GP.AddArc(Rec.Left, Rec.Top, Diam, Diam, 90.0F, 180.0F)
                GP.AddArc(Rec.Right - Diam, Rec.Top, Diam, Diam, 270.0F, 180.0F)
            Else
                GP.AddArc(Rec.Left, Rec.Top, Diam, Diam, 180.0F, 90.0F)
                GP.AddArc(Rec.Right - Diam, Rec.Top, Diam, Diam, 270.0F, 90.0F)
                GP.AddArc(Rec.Right - Diam, Rec.Bottom - Diam, Diam, Diam, 0.0F, 90.0F)
                GP.AddArc(Rec.Left, Rec.Bottom - Diam, Diam, Diam, 90.0F, 90.0F)
            End If
            GP.CloseAllFigures()
            Return GP
        End Function
        ''' <summary>
        ''' Builds a six-point outline with flat top and bottom edges and pointed left and right
        ''' tips at mid-height. Angle sets how far the slanted sides lean in: offset =
        ''' 0.5*Height/tan(Angle). With the default PI/3 and a height of 24, offset = 12/1.732 ≈
        ''' 6.93, rounded to 7, so the top edge runs from X+7 to Right-7.
        ''' </summary>
        Public Shared Function CreateHexagon(ByVal Rec As Rectangle, Optional ByVal Angle As Double = System.Math.PI / 3) As Drawing2D.GraphicsPath
            If Rec.Width < 3 Then Rec.Width = 3
            If Rec.Height < 3 Then Rec.Height = 3


            Dim offset As Integer = System.Convert.ToInt32(0.5 * Rec.Height / System.Math.Tan(Angle))
            Dim GP As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
            With GP
                .AddLines(New Point() { _
                         New Point(Rec.X + offset, Rec.Y), _
                         New Point(Rec.Right - offset, Rec.Y), _
                         New Point(Rec.Right, System.Convert.ToInt32(0.5 * (Rec.Top + Rec.Bottom))), _
                         New Point(Rec.Right - offset, Rec.Bottom), _
                         New Point(Rec.X + offset, Rec.Bottom), _
                         New Point(Rec.X, System.Convert.ToInt32(0.5 * (Rec.Top + Rec.Bottom))) _
                        })
            End With
            GP.CloseAllFigures()
            Return GP
        End Function
#End Region
#Region " Brushes, Pens and Palettes "
        ''' <summary>
        ''' Builds a vertical gradient brush for a box fill. The blend positions 0, SHD, SHD, 1 make
        ''' two ramps with a hard step between them. Colour 0 fades to colour 1 over the top
        ''' HighlightSize pixels, then the fill jumps to colour 2 and fades to colour 3 at the
        ''' bottom. Example: HighlightSize 8 on a 40-pixel box gives SHD = 0.2, so the step falls 8
        ''' pixels down. The caller disposes the brush.
        ''' </summary>
        Public Shared Function FillBrushConstant(ByVal iRec As RectangleF, ByVal iPalette As EH_Box_Palette, ByVal bSelected As Boolean, ByVal HighlightSize As Single) As Brush
            Dim lgb As Drawing2D.LinearGradientBrush
            Dim blend As Drawing2D.ColorBlend


            Dim SHD As Single = HighlightSize / iRec.Height
            blend = New Drawing2D.ColorBlend(4)
            ' Selected boxes are tinted green: the dark-bodied palettes Black and Error get a deep
            ' green, the rest a light green; Highlight keeps the same translucent white in both
            ' states.
            If bSelected Then
                Select Case iPalette
                    Case EH_Box_Palette.Black, EH_Box_Palette.Error
                        blend.Colors(0) = Color.FromArgb(220, 255, 185)
                        blend.Colors(1) = Color.FromArgb(185, 255, 105)
                        blend.Colors(2) = Color.FromArgb(120, 200, 0)
                        blend.Colors(3) = Color.FromArgb(45, 90, 0)
                    Case EH_Box_Palette.White, EH_Box_Palette.Message, EH_Box_Palette.Info, EH_Box_Palette.Warning
                        blend.Colors(0) = Color.FromArgb(240, 255, 230)
                        blend.Colors(1) = Color.FromArgb(235, 255, 210)
                        blend.Colors(2) = Color.FromArgb(170, 250, 65)
                        blend.Colors(3) = Color.FromArgb(105, 210, 0)
                    Case EH_Box_Palette.Highlight
                        blend.Colors(0) = Color.FromArgb(200, 255, 255, 255)
                        blend.Colors(1) = Color.FromArgb(160, 255, 255, 255)
                        blend.Colors(2) = Color.FromArgb(50, 255, 255, 255)
                        blend.Colors(3) = Color.FromArgb(0, 255, 255, 255)
                End Select
            Else
                Select Case iPalette
                    Case EH_Box_Palette.Black
                        blend.Colors(0) = Color.FromArgb(220, 220, 220)
                        blend.Colors(1) = Color.FromArgb(150, 150, 150)
                        blend.Colors(2) = Color.FromArgb(60, 60, 70)
                        blend.Colors(3) = Color.FromArgb(10, 10, 20)
                    Case EH_Box_Palette.White
                        blend.Colors(0) = Color.FromArgb(255, 255, 255)
                        blend.Colors(1) = Color.FromArgb(240, 240, 240)
                        blend.Colors(2) = Color.FromArgb(200, 200, 200)
                        blend.Colors(3) = Color.FromArgb(130, 130, 130)
                    Case EH_Box_Palette.Info
                        blend.Colors(0) = Color.FromArgb(200, 200, 250)
                        blend.Colors(1) = Color.FromArgb(120, 140, 250)
                        blend.Colors(2) = Color.FromArgb(20, 20, 200)
                        blend.Colors(3) = Color.FromArgb(5, 5, 125)
                    Case EH_Box_Palette.Message
                        blend.Colors(0) = Color.FromArgb(230, 255, 200)
                        blend.Colors(1) = Color.FromArgb(200, 255, 150)
                        blend.Colors(2) = Color.FromArgb(90, 250, 0)
                        blend.Colors(3) = Color.FromArgb(10, 180, 0)
                    Case EH_Box_Palette.Warning
                        blend.Colors(0) = Color.FromArgb(255, 250, 170)
                        blend.Colors(1) = Color.FromArgb(255, 230, 130)
                        blend.Colors(2) = Color.FromArgb(255, 140, 20)
                        blend.Colors(3) = Color.FromArgb(255, 90, 20)
                    Case EH_Box_Palette.Error
                        blend.Colors(0) = Color.FromArgb(255, 180, 180)
                        blend.Colors(1) = Color.FromArgb(250, 135, 135)
                        blend.Colors(2) = Color.FromArgb(200, 0, 0)
                        blend.Colors(3) = Color.FromArgb(180, 0, 0)
                    ' Highlight fades from alpha 200 to fully transparent white, so it serves as
                    ' an overlay on another fill, as Internal_RenderHighlight_02 uses it.
                    Case EH_Box_Palette.Highlight
                        blend.Colors(0) = Color.FromArgb(200, 255, 255, 255)
                        blend.Colors(1) = Color.FromArgb(160, 255, 255, 255)
                        blend.Colors(2) = Color.FromArgb(50, 255, 255, 255)
                        blend.Colors(3) = Color.FromArgb(0, 255, 255, 255)
                End Select
            End If
            blend.Positions(0) = 0.0F
            blend.Positions(1) = SHD
            blend.Positions(2) = SHD
            blend.Positions(3) = 1.0F
            ' Widening only horizontally leaves the colour ramp unchanged, since a Vertical
            ' gradient varies only with Y.
            iRec.Inflate(100, 0)
            ' Red and Orange are placeholders; assigning InterpolationColors replaces them with
            ' the blend.
            lgb = New Drawing2D.LinearGradientBrush(iRec, Color.Red, Color.Orange, Drawing2D.LinearGradientMode.Vertical)
            lgb.InterpolationColors = blend
            ' Outside the rectangle the gradient repeats mirrored instead of ending.
            lgb.WrapMode = Drawing2D.WrapMode.TileFlipXY
            Return lgb
        End Function
        ''' <summary>
        ''' Text colour paired with FillBrushConstant. It is black by default and white on an
        ''' unselected Black box. When selected, it is light green on the deep green fill of Black
        ''' and Error, and dark green on the light green fill of the others.
        ''' </summary>
        Public Shared Function TextColor(ByVal Palette As EH_Box_Palette, ByVal bSelected As Boolean) As Color
            Dim cTxt As Color = Color.Black
            If bSelected Then
                If Palette = EH_Box_Palette.Black Or Palette = EH_Box_Palette.Error Then
                    cTxt = Color.FromArgb(190, 255, 115)
                Else
                    cTxt = Color.FromArgb(45, 95, 0)
                End If
            Else
                If Palette = EH_Box_Palette.Black Then cTxt = Color.White
            End If
            Return cTxt
        End Function
#End Region
#Region " Scripting "
        ''' <summary>
        ''' Render this object to the target device context.
        ''' </summary>
        ''' <param name="G">Graphics device context.</param>
        ''' <param name="bSelected">Is the component supposed to be rendered as selected?</param>
        ''' <param name="bIncludeText">Should the component text be rendered?</param>
        Public Sub RenderToDevice(ByVal G As Graphics, ByVal bSelected As Boolean, ByVal bIncludeText As Boolean)
            ' This overload passes True for bPreview, so the hatch overlay is never drawn.
            RenderToDevice(G, bSelected, True, bIncludeText)
        End Sub
        ''' <summary>
        ''' Layer order matters. Grips come first, so grips placed on the box edge by the Y-only Add
        ''' overloads end up half covered by the body. Then come the fill, the hatch when bPreview
        ''' is False, the outlines over the fill, and the text last.
        ''' </summary>
        Public Sub RenderToDevice(ByVal G As Graphics, ByVal bSelected As Boolean, ByVal bPreview As Boolean, ByVal bIncludeText As Boolean)
            Internal_RenderGrips_01(G)
            Internal_RenderBackground_02(G, bSelected)
            If bPreview = False Then Internal_RenderPreviewFill_02(G)
            Internal_RenderOutlines_03(G)
            If bIncludeText Then Internal_RenderText_04(G, bSelected)
        End Sub

        ''' <summary>
        ''' Render this object to the target device context.
        ''' </summary>
        ''' <param name="G">Graphics device context.</param>
        Public Sub RenderToDevice(ByVal G As Graphics, ByVal color_override As Color, ByVal bPreview As Boolean, ByVal bIncludeText As Boolean)
            ' Variant with a solid colour instead of a palette gradient; the translucent Highlight
            ' fill is laid over it so the top band still shows.
            Internal_RenderGrips_01(G)
            Internal_RenderBackground_02(G, color_override, False)
            Internal_RenderHighlight_02(G)
            If bPreview = False Then Internal_RenderPreviewFill_02(G)
            Internal_RenderOutlines_03(G)
            If bIncludeText Then

                ' Picks contrasting text by HSL lightness, (max+min)/2 of the RGB channels.
                ' Example: RGB(0,0,139) gives 139/255/2 ≈ 0.27, below 0.4, so the text is white.
                If color_override.GetBrightness < 0.4 Then Internal_RenderText_04(G, Color.White) Else Internal_RenderText_04(G, Color.Black)
            End If
        End Sub
#End Region
#Region " Virtual Render Functions "
        ''' <summary>
        ''' Elements(0) is the horizontal scale of the canvas transform; below 0.5, grips are
        ''' skipped. Each grip is a black disc of radius 5 with a white core of radius 3 at the same
        ''' centre.
        ''' </summary>
        Public Sub Internal_RenderGrips_01(ByVal G As Graphics)
            ' HACK SO THAT MINI COMPONENTS DO NOT HAVE GRIPS
            If G.Transform.Elements(0) < 0.5 Then Return

            Dim GripSize As Integer = 5
            Dim GripCore As Integer = 3
            For Each Grip As Point In m_InputGrips
                G.FillEllipse(Brushes.Black, Grip.X - GripSize, Grip.Y - GripSize, 2 * GripSize, 2 * GripSize)
                G.FillEllipse(Brushes.White, Grip.X - GripCore, Grip.Y - GripCore, 2 * GripCore, 2 * GripCore)
            Next
            For Each Grip As Point In m_OutputGrips
                G.FillEllipse(Brushes.Black, Grip.X - GripSize, Grip.Y - GripSize, 2 * GripSize, 2 * GripSize)
                G.FillEllipse(Brushes.White, Grip.X - GripCore, Grip.Y - GripCore, 2 * GripCore, 2 * GripCore)
            Next
        End Sub
        ''' <summary>
        ''' Draws half-discs instead. Sweeps start clockwise from the X axis, so 90 for 180 degrees
        ''' gives the left half for inputs and 270 for 180 the right half for outputs, pointing away
        ''' from the box sides.
        ''' </summary>
        Public Sub Internal_RenderGrips_Alternative_01(ByVal G As Graphics)
            ' HACK SO THAT MINI COMPONENTS DO NOT HAVE GRIPS
            If G.Transform.Elements(0) < 0.5 Then Return

            Dim GripSize As Integer = 5
            Dim GripCore As Integer = 3
            For Each Grip As Point In m_InputGrips
                G.FillPie(Brushes.Black, Grip.X - GripSize, Grip.Y - GripSize, 2 * GripSize, 2 * GripSize, 90, 180)
                G.FillPie(Brushes.White, Grip.X - GripCore, Grip.Y - GripCore, 2 * GripCore, 2 * GripCore, 90, 180)
            Next
            For Each Grip As Point In m_OutputGrips
                G.FillPie(Brushes.Black, Grip.X - GripSize, Grip.Y - GripSize, 2 * GripSize, 2 * GripSize, 270, 180)
                G.FillPie(Brushes.White, Grip.X - GripCore, Grip.Y - GripCore, 2 * GripCore, 2 * GripCore, 270, 180)
            Next
        End Sub

        ''' <summary>
        ''' A new gradient brush is built on each call from the current palette and highlight, then
        ''' disposed after the fill.
        ''' </summary>
        Public Sub Internal_RenderBackground_02(ByVal G As Graphics, ByVal bSelected As Boolean)
            Dim BGB As Brush
            BGB = FillBrushConstant(m_Box, m_Palette, bSelected, m_Highlight)
            G.FillPath(BGB, OuterPath)
            BGB.Dispose()
        End Sub
        Public Sub Internal_RenderBackground_02(ByVal G As Graphics, ByVal cOverride As Color, Optional ByVal bIncludeAlphaGrid As Boolean = False)
            ' With a translucent colour and bIncludeAlphaGrid set, a checkerboard goes underneath
            ' so the transparency shows; opaque colours skip it.
            If bIncludeAlphaGrid AndAlso cOverride.A < 255 Then
                Dim alphaBackground = New System.Drawing.Drawing2D.HatchBrush(System.Drawing.Drawing2D.HatchStyle.LargeCheckerBoard, Color.White, Color.LightGray)
                G.FillPath(alphaBackground, OuterPath)
                alphaBackground.Dispose()
            End If
            Dim BGB As Brush
            BGB = New SolidBrush(cOverride)
            G.FillPath(BGB, OuterPath)
            BGB.Dispose()
        End Sub

        ''' <summary>
        ''' Overlays a faint diagonal hatch, translucent black on translucent white, inside the
        ''' inner outline so the outer stroke stays clear.
        ''' </summary>
        Public Sub Internal_RenderPreviewFill_02(ByVal G As Graphics)
            Dim Hatch As Drawing2D.HatchBrush
            Dim GP As Drawing2D.GraphicsPath

            GP = InnerPath()
            If GP Is Nothing Then Exit Sub

            Hatch = New Drawing2D.HatchBrush(Drawing2D.HatchStyle.DarkUpwardDiagonal, Color.FromArgb(35, Color.Black), Color.FromArgb(50, Color.White))
            G.FillPath(Hatch, GP)
            Hatch.Dispose()
            Hatch = Nothing
        End Sub
        Public Sub Internal_RenderHighlight_02(ByVal G As Graphics)
            Dim BGB As Brush
            BGB = FillBrushConstant(m_Box, EH_Box_Palette.Highlight, False, m_Highlight)
            G.FillPath(BGB, OuterPath)
            BGB.Dispose()
        End Sub
        ''' <summary>
        ''' The black outer stroke is always drawn; the white inner stroke is drawn only above half
        ''' zoom, where a one-pixel inset is still visible.
        ''' </summary>
        Public Sub Internal_RenderOutlines_03(ByVal G As Graphics)
            G.DrawPath(Pens.Black, OuterPath)
            If G.Transform.Elements(0) > 0.5 Then
                Dim ContourPen As Pen = InnerContourPen()
                G.DrawPath(ContourPen, InnerPath)
                ContourPen.Dispose()
            End If
        End Sub
        ''' <summary>
        ''' Strokes only the outer path with a caller-supplied pen; the caller keeps ownership of
        ''' the pen.
        ''' </summary>
        Public Sub Internal_RenderOutlines_03(ByVal G As Graphics, ByVal pen As Pen)
            G.DrawPath(pen, OuterPath)
        End Sub
        ''' <summary>
        ''' Skips text when the zoom is exactly 0.4, and the colour overload below also skips any
        ''' zoom at or below 0.4. Sets the rendering hint to ClearType at exactly 1:1 and
        ''' anti-aliased otherwise, then passes the palette's text colour on.
        ''' </summary>
        Public Sub Internal_RenderText_04(ByVal G As Graphics, ByVal bSelected As Boolean)
            If String.IsNullOrEmpty(m_Text) Then Exit Sub
            Dim zoom As Single = G.Transform.Elements(0)
            If zoom = 0.4 Then Return
            If zoom = 1.0 Then
                G.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
            Else
                G.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
            End If

            Internal_RenderText_04(G, EH_UI_Box.TextColor(Palette, bSelected))
        End Sub
        Public Sub Internal_RenderText_04(ByVal G As Graphics, ByVal cOverride As Color)
            If String.IsNullOrEmpty(m_Text) Then Exit Sub
            If G.Transform.Elements(0) <= 0.4 Then Exit Sub
            Dim TBR As SolidBrush
            Dim SF As StringFormat
            Dim matrix, rotate As Drawing2D.Matrix

            TBR = New SolidBrush(cOverride)
            Select Case m_Orientation
                Case EH_Box_TextOrientation.Horizontal

                    If G.Transform.Elements(0) = 1.0F Then
                        G.TextRenderingHint = EH_TextRenderingConstants.EH_ClearType
                    Else
                        G.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
                    End If
                    ' Centred in the box both ways, with an ellipsis when the text does not fit.
                    SF = New StringFormat
                    SF.Alignment = StringAlignment.Center
                    SF.LineAlignment = StringAlignment.Center
                    SF.Trimming = Drawing.StringTrimming.EllipsisCharacter

                    G.DrawString(m_Text, m_Font, TBR, m_Box, SF)
                    SF.Dispose()

                Case EH_Box_TextOrientation.Vertical

                    ' The current transform is cloned so it can be restored after drawing; leaving
                    ' the rotated transform on G would skew everything drawn later.
                    matrix = G.Transform.Clone
                    rotate = matrix.Clone

                    ' Translate and Rotate both prepend by default, so the text is rotated about
                    ' its own origin and then placed at TextPos; -90 degrees makes it read from
                    ' bottom to top.
                    With TextPos()
                        rotate.Translate(.X, .Y)
                    End With

                    rotate.Rotate(-90.0F)

                    G.Transform = rotate
                    G.TextRenderingHint = EH_TextRenderingConstants.EH_AntiAlias
                    ' Drawn at the local origin, which the transform maps to TextPos.
                    G.DrawString(m_Text, m_Font, TBR, 0.0F, 0.0F)

                    G.Transform = matrix
            End Select
            TBR.Dispose()
        End Sub
        ''' <summary>
        ''' Draws the icon centred on the box, nudged by x_offset and y_offset, and skips it below
        ''' zoom_cutoff. Example: a box from X 0 to 24 and a 16-pixel icon give X = 12 - 8 = 4.
        ''' Passing width and height draws the image at its pixel size rather than scaling it by its
        ''' resolution.
        ''' </summary>
        Public Sub RenderIconInBox(ByVal icon As System.Drawing.Image, ByVal G As System.Drawing.Graphics, Optional ByVal interpolation As System.Drawing.Drawing2D.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic, Optional ByVal zoom_cutoff As Single = 0.5F, Optional ByVal x_offset As Integer = 0, Optional ByVal y_offset As Integer = 0)

            ' Don't draw null icons.
            If icon Is Nothing Then Return

            ' HACK SO THAT MINI COMPONENTS DO NOT FEATURE ICONS.
            If G.Transform.Elements(0) < zoom_cutoff Then Return
            If G.Transform.Elements(0) = 1.0! Then interpolation = Drawing2D.InterpolationMode.NearestNeighbor

            Dim X As Integer = CInt(0.5 * (m_Box.Left + m_Box.Right) - 0.5 * icon.Width) + x_offset
            Dim Y As Integer = CInt(0.5 * (m_Box.Top + m_Box.Bottom) - 0.5 * icon.Height) + y_offset

            G.DrawImage(icon, X, Y, icon.Width, icon.Height)

        End Sub

#End Region
    End Class
End Namespace
