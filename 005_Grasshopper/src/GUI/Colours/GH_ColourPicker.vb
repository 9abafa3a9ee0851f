' Implements an interactive colour picker that draws an RGB or HSV colour space as a pseudo-3D
' box. The box holds a square colour field that slides along the box depth, and the control adds
' an alpha strip, swatches for the original and current colour, two mode buttons and three channel
' sliders. The colour is held as three normalised coordinates (Ut, Vt, Wt) plus an alpha byte, and
' their meaning depends on the current mode; Colour turns them into a Color and SetColour turns a
' Color back into them. Mouse and slider handlers rewrite those coordinates, repaint and raise
' ColourChanged, as dynamic during a drag and semipermanent when the mouse is released or a slider
' commits. All painting runs from OnPaintBackground, using geometry recomputed on every access
' from FieldOffset, FieldSize and the coordinates.
Imports System.Drawing
Imports System.Windows.Forms

Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports System.Runtime.CompilerServices


Namespace Grasshopper.GUI.Colours
''' <summary>
''' Grasshopper native colour picker used for colour parameters
''' </summary>
Partial Public Class GH_ColourPicker
    Inherits UserControl

#Region " Events "
    ''' <summary>
    ''' Raised through OnColourChanged with the original colour, the current colour and whether the
    ''' change is still in progress (dynamic) or finished (semipermanent).
    ''' </summary>
    Public Event ColourChanged(sender As GH_ColourPicker, e As GH_ColourPickerEventArgs)
    ''' <summary>
    ''' Builds the event arguments from m_Original and the Colour property at the moment of the
    ''' call, so callers must update the coordinates before calling it.
    ''' </summary>
    Public Sub OnColourChanged(nType As GH_ColourPickerEventType)
        Dim ea As New GH_ColourPickerEventArgs(m_Original, Colour, nType)
        RaiseEvent ColourChanged(Me, ea)
    End Sub
#End Region
    
#Region " Fields "
    ''' <summary>
    ''' Three normalised coordinates read and written through Ut, Vt and Wt (indices 0, 1, 2). In
    ''' RGB mode Ut is green, Vt is one minus red and Wt is blue; in HSV mode Ut is one minus
    ''' saturation, Vt is one minus value and Wt is hue as a fraction of a full turn. Ut and Vt
    ''' locate the pivot inside the colour field and Wt places the field along the box depth.
    ''' </summary>
    Private m_ColorParam() As Single

    ''' <summary>
    ''' Selects how m_ColorParam is interpreted and which corner colours and gradients are drawn;
    ''' changing it without reconverting the coordinates changes the colour that Colour returns.
    ''' </summary>
    Private m_Mode As GH_ColourPickerMode
    ''' <summary>
    ''' Colour supplied to SetColour with bSetOriginal set; painted in the left swatch, restored by
    ''' clicking it and passed in every ColourChanged event.
    ''' </summary>
    Private m_Original As Color
    ''' <summary>
    ''' Alpha is kept apart from the three coordinates and applied to every corner colour, so it
    ''' survives mode switches unchanged.
    ''' </summary>
    Private m_Alpha As Byte

#Region " Styling "
    ''' <summary>
    ''' Top-left offset of the drawn box within the control; every styling point derives from it.
    ''' </summary>
    Private m_FieldOffset As Size
    Private m_FieldSize As Integer
#End Region

    ''' <summary>
    ''' Drag state set by MouseDown for the pivot, the depth grip and the alpha strip; at most one
    ''' is set per press because MouseDown returns after setting one, and MouseUp clears them all.
    ''' </summary>
    Private m_bDragPivot As Boolean
    Private m_bDragGrip As Boolean
    Private m_bDragAlpha As Boolean
    ''' <summary>
    ''' Set when the original swatch is clicked so MouseUp still raises a semipermanent change even
    ''' though no drag took place.
    ''' </summary>
    Private m_bSampleOriginal As Boolean
#End Region

    Private Sub GH_ColourPicker_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
    End Sub

    ''' <summary>
    ''' Reads the stored mode name, defaulting to RGB; a stored value other than RGB or HSV leaves
    ''' the current mode untouched. SetMode only relabels and rescales the sliders, so the
    ''' coordinates are not converted here.
    ''' </summary>
    Private Sub LoadStickyUserSettings()
        Dim value As String = Global_Proc.Settings.GetValue("ColourPicker:Mode", "RGB")

        Select Case value
            Case "RGB"
                SetMode(GH_ColourPickerMode.RGB)

            Case "HSV"
                SetMode(GH_ColourPickerMode.HSV)
        End Select
    End Sub
    ''' <summary>
    ''' Stores the mode under the same key LoadStickyUserSettings reads; called when the control
    ''' loses focus.
    ''' </summary>
    Private Sub SaveStickyUserSettings()
        Select Case m_Mode
            Case GH_ColourPickerMode.RGB
                Global_Proc.Settings.SetValue("ColourPicker:Mode", "RGB")

            Case GH_ColourPickerMode.HSV
                Global_Proc.Settings.SetValue("ColourPicker:Mode", "HSV")
        End Select
    End Sub

    ''' <summary>
    ''' Field size in screen pixels
    ''' </summary>
    Public Property FieldSize() As Integer
        Get
            Return m_FieldSize
        End Get

        Set(value As Integer)
            m_FieldSize = value
        End Set
    End Property
    ''' <summary>
    ''' Depth of the drawn box, a quarter of FieldSize rounded by Convert.ToInt32 to the nearest
    ''' integer with ties to even, e.g. FieldSize 200 gives 50 and FieldSize 10 gives 2 (2.5 rounds
    ''' down).
    ''' </summary>
    Public ReadOnly Property FieldDepth() As Integer
        Get
            Return Convert.ToInt32(m_FieldSize * 0.25)
        End Get
    End Property

    Public Property FieldOffset() As Size
        Get
            Return m_FieldOffset
        End Get

        Set(value As Size)
            m_FieldOffset = value
        End Set
    End Property
    Public Property FieldOffsetX() As Integer
        Get
            Return m_FieldOffset.Width
        End Get

        Set(value As Integer)
            ' Size is a structure, so assigning Width only persists because m_FieldOffset is a
            ' field rather than a copy returned by a property.
            m_FieldOffset.Width = value
        End Set
    End Property
    Public Property FieldOffsetY() As Integer
        Get
            Return m_FieldOffset.Height
        End Get

        Set(value As Integer)
            m_FieldOffset.Height = value
        End Set
    End Property


    ''' <summary>
    ''' Get the current colour space.
    ''' </summary>
    Public ReadOnly Property Mode() As GH_ColourPickerMode
        Get
            Return m_Mode
        End Get
    End Property
    ''' <summary>
    ''' Set the colour space mode and reset the sliders.
    ''' </summary>
    ''' <param name="nMode">Colour space mode to switch to.</param>
    Public Sub SetMode(nMode As GH_ColourPickerMode)
        ' Only the mode, labels and slider ranges change here; the stored coordinates keep their
        ' old meaning, so a caller switching modes must read Colour first and pass it back through
        ' SetColour afterwards, as the mode buttons in MouseDown do.
        m_Mode = nMode

        Select Case nMode
            Case GH_ColourPickerMode.RGB
                lblChannel1.Text = "R"
                lblChannel2.Text = "G"
                lblChannel3.Text = "B"

                ' RGB channels are whole numbers 0 to 255; only channel 1 gets a display format,
                ' which also replaces the degree suffix used in HSV.
                sldChannel1.Min = 0
                sldChannel1.Max = 255
                sldChannel1.NumericFormat = "##0"
                sldChannel1.DisplayFormat = "{0}"

                sldChannel2.Min = 0
                sldChannel2.Max = 255
                sldChannel2.NumericFormat = "##0"

                sldChannel3.Min = 0
                sldChannel3.Max = 255
                sldChannel3.NumericFormat = "##0"

            Case GH_ColourPickerMode.HSV
                lblChannel1.Text = "H"
                lblChannel2.Text = "S"
                lblChannel3.Text = "V"

                ' Hue is shown in degrees 0 to 360, and saturation and value as fractions 0 to 1
                ' with two decimals; SetChannelSliders and ParseChannelSliders scale to these same
                ' ranges.
                sldChannel1.Min = 0
                sldChannel1.Max = 360
                sldChannel1.NumericFormat = "##0"
                sldChannel1.DisplayFormat = "{0}°"

                sldChannel2.Min = 0
                sldChannel2.Max = 1
                sldChannel2.NumericFormat = "0.00"

                sldChannel3.Min = 0
                sldChannel3.Max = 1
                sldChannel3.NumericFormat = "0.00"
        End Select
    End Sub
    ''' <summary>
    ''' Change visibility of the channel controls.
    ''' </summary>
    Public Property ChannelSliders() As Boolean
        Get
            ' Hiding the slider table also shrinks DesiredSize, which adds the table height only
            ' while it is visible.
            Return tblSliderControls.Visible
        End Get
        Set(value As Boolean)
            tblSliderControls.Visible = value
        End Set
    End Property

    ''' <summary>
    ''' Retrieve a size of the ideal canvas frame.
    ''' </summary>
    Public ReadOnly Property DesiredSize() As Size
        Get
            Dim w, h As Integer

            ' Width reaches 10 pixels past the alpha strip, whose right edge the HSV button also
            ' shares; height reaches 20 pixels below the swatch row.
            w = Me.AlphaField.Right + 10
            h = Me.OriginalColourField.Bottom + 20

            If ChannelSliders = True Then
                h = h + tblSliderControls.Height
            End If

            Return New Size(w, h)
        End Get
    End Property

    ''' <summary>
    ''' Ut, Vt and Wt expose m_ColorParam directly with no clamping or repaint; the mouse setters
    ''' clamp to 0..1 before assigning, and values set here are used as they are.
    ''' </summary>
    Public Property Ut() As Single
        Get
            Return m_ColorParam(0)
        End Get
        Set(value As Single)
            m_ColorParam(0) = value
        End Set
    End Property
    Public Property Vt() As Single
        Get
            Return m_ColorParam(1)
        End Get
        Set(value As Single)
            m_ColorParam(1) = value
        End Set
    End Property
    Public Property Wt() As Single
        Get
            Return m_ColorParam(2)
        End Get
        Set(value As Single)
            m_ColorParam(2) = value
        End Set
    End Property
    ''' <summary>
    ''' Setting Alpha does not repaint; it only affects colours built after the change.
    ''' </summary>
    Public Property Alpha() As Byte
        Get
            Return m_Alpha
        End Get
        Set(value As Byte)
            m_Alpha = value
        End Set
    End Property

    Public ReadOnly Property Colour() As Color
        Get


            ' RGB mode interpolates bilinearly between the four corner colours of the field at its
            ' current depth: cT blends the lower corners (LL to LR) and cB the upper corners (UL
            ' to UR) by Ut, then Vt blends from the upper result to the lower one. Example: red 1,
            ' green 0, blue 0 gives Ut 0, Vt 0, Wt 0, so the result is Col_UL at depth 0, which is
            ' pure red.
            If m_Mode = GH_ColourPickerMode.RGB Then
                Dim c1, c2, c3, c4 As Color
                c1 = Col_LL : c2 = Col_LR : c3 = Col_UL : c4 = Col_UR

                Dim cT, cB, cF As Color
                cT = BlendColours(c1, c2, Me.Ut)
                cB = BlendColours(c3, c4, Me.Ut)
                cF = BlendColours(cB, cT, Me.Vt)

                Return cF
            Else

                ' HSV mode reverses the flips made in SetColour: saturation is 1 - Ut and value is
                ' 1 - Vt, with Wt as hue; the 0..1 outputs are scaled to 0..255 and rounded.
                Dim r, g, b As Double
                HSV2RGB(Wt, 1 - Ut, 1 - Vt, r, g, b)

                Return Color.FromArgb(m_Alpha, _
                                                     Convert.ToInt32(255 * r), _
                                                     Convert.ToInt32(255 * g), _
                                                     Convert.ToInt32(255 * b))

            End If
        End Get
    End Property
    ''' <summary>
    ''' Converts a Color into the coordinates for the current mode, updates the sliders to match and
    ''' schedules a repaint; it raises no ColourChanged event itself.
    ''' </summary>
    Public Sub SetColour(C As Color, bSetOriginal As Boolean)
        If (bSetOriginal) Then m_Original = C

        Me.Alpha = C.A

        ' Channels are normalised to 0..1 first, e.g. R 204 becomes 0.8, so in RGB mode Vt becomes
        ' 0.2.
        Dim rF As Single = C.R / 255.0F
        Dim gF As Single = C.G / 255.0F
        Dim bF As Single = C.B / 255.0F

        Dim h, s, v As Double

        If Me.Mode = GH_ColourPickerMode.RGB Then
            Me.Ut = gF
            Me.Vt = 1 - rF
            Me.Wt = bF
        Else
            ' For greys, black and white RGB2HSV returns hue 0 and saturation 0, so the field
            ' moves to hue 0 with the pivot on the right edge, while the grey itself is still
            ' reproduced by Colour.
            RGB2HSV(rF, gF, bF, h, s, v)

            Me.Wt = Convert.ToSingle(h)
            Me.Ut = 1 - Convert.ToSingle(s)
            Me.Vt = 1 - Convert.ToSingle(v)
        End If

        SetChannelSliders()

        Invalidate()
    End Sub

#Region " Styling Points "
    ''' <summary>
    ''' Styling points A to H are the corners of a box drawn in oblique projection: A, B, F, E form
    ''' the front face and D, C, G, H the back face, shifted right and up by FieldDepth. With
    ''' FieldOffset (10,10), FieldSize 200 and depth 50, A is (10,260), B (210,260), C (260,210), D
    ''' (60,210), E (10,60), F (210,60), G (260,10) and H (60,10).
    ''' </summary>
    Private ReadOnly Property A() As Point
        Get
            Return New Point(Me.FieldOffsetX, Me.FieldOffsetY + Me.FieldDepth + Me.FieldSize)
        End Get
    End Property
    Private ReadOnly Property B() As Point
        Get
            Return New Point(Me.FieldOffsetX + Me.FieldSize, Me.FieldOffsetY + Me.FieldDepth + Me.FieldSize)
        End Get
    End Property
    Private ReadOnly Property C() As Point
        Get
            Return New Point(Me.FieldOffsetX + Me.FieldSize + Me.FieldDepth, Me.FieldOffsetY + Me.FieldSize)
        End Get
    End Property
    Private ReadOnly Property D() As Point
        Get
            Return New Point(Me.FieldOffsetX + Me.FieldDepth, Me.FieldOffsetY + Me.FieldSize)
        End Get
    End Property

    Private ReadOnly Property E() As Point
        Get
            Return New Point(Me.FieldOffsetX, Me.FieldOffsetY + Me.FieldDepth)
        End Get
    End Property
    Private ReadOnly Property F() As Point
        Get
            Return New Point(Me.FieldOffsetX + Me.FieldSize, Me.FieldOffsetY + Me.FieldDepth)
        End Get
    End Property
    Private ReadOnly Property G() As Point
        Get
            Return New Point(Me.FieldOffsetX + Me.FieldSize + Me.FieldDepth, Me.FieldOffsetY)
        End Get
    End Property
    Private ReadOnly Property H() As Point
        Get
            Return New Point(Me.FieldOffsetX + Me.FieldDepth, Me.FieldOffsetY)
        End Get
    End Property
#End Region

#Region " Styling Colours "
    ''' <summary>
    ''' Corner colours of the RGB cube, each carrying the current alpha. In RGB mode A to D are the
    ''' bottom face (black, green, cyan, blue) and E to H the top face (red, yellow, white,
    ''' magenta); in HSV mode the field corners compute their own colours and do not use these.
    ''' </summary>
    Private ReadOnly Property Col_A() As Color
        Get
            If m_Mode = GH_ColourPickerMode.RGB Then
                Return Color.FromArgb(m_Alpha, Color.Black)
            Else
                Return Color.FromArgb(m_Alpha, Color.Black)
            End If
        End Get
    End Property
    Private ReadOnly Property Col_B() As Color
        Get
            If m_Mode = GH_ColourPickerMode.RGB Then
                Return Color.FromArgb(m_Alpha, 0, 255, 0)
            Else
                Return Color.FromArgb(m_Alpha, Color.Black)
            End If
        End Get
    End Property
    Private ReadOnly Property Col_C() As Color
        Get
            If m_Mode = GH_ColourPickerMode.RGB Then
                Return Color.FromArgb(m_Alpha, Color.Cyan)
            Else
                Return Color.FromArgb(m_Alpha, Color.Black)
            End If
        End Get
    End Property
    Private ReadOnly Property Col_D() As Color
        Get
            If m_Mode = GH_ColourPickerMode.RGB Then
                Return Color.FromArgb(m_Alpha, Color.Blue)
            Else
                Return Color.FromArgb(m_Alpha, Color.Black)
            End If
        End Get
    End Property

    Private ReadOnly Property Col_E() As Color
        Get
            If m_Mode = GH_ColourPickerMode.RGB Then
                Return Color.FromArgb(m_Alpha, Color.Red)
            Else
                Return Color.FromArgb(m_Alpha, Color.Red)
            End If
        End Get
    End Property
    Private ReadOnly Property Col_F() As Color
        Get
            If m_Mode = GH_ColourPickerMode.RGB Then
                Return Color.FromArgb(m_Alpha, Color.Yellow)
            Else
                Return Color.FromArgb(m_Alpha, Color.White)
            End If
        End Get
    End Property
    Private ReadOnly Property Col_G() As Color
        Get
            If m_Mode = GH_ColourPickerMode.RGB Then
                Return Color.FromArgb(m_Alpha, Color.White)
            Else
                Return Color.FromArgb(m_Alpha, Color.White)
            End If
        End Get
    End Property
    Private ReadOnly Property Col_H() As Color
        Get
            If m_Mode = GH_ColourPickerMode.RGB Then
                Return Color.FromArgb(m_Alpha, Color.Magenta)
            Else
                Return Color.FromArgb(m_Alpha, Color.Red)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Field corners at the current depth: each blends a front-face colour toward the matching
    ''' back-face colour by Wt, which adds blue. At Wt 0 the field spans black, green, yellow and
    ''' red, and at Wt 1 it spans blue, cyan, white and magenta. In HSV mode the lower corners are
    ''' black, the upper right is white and the upper left is the fully saturated hue.
    ''' </summary>
    Private ReadOnly Property Col_LL() As Color
        Get
            If m_Mode = GH_ColourPickerMode.RGB Then
                Return BlendColours(Col_A, Col_D, Wt)
            Else
                Return Color.FromArgb(m_Alpha, Color.Black)
            End If
        End Get
    End Property
    Private ReadOnly Property Col_LR() As Color
        Get
            If m_Mode = GH_ColourPickerMode.RGB Then
                Return BlendColours(Col_B, Col_C, Wt)
            Else
                Return Color.FromArgb(m_Alpha, Color.Black)
            End If
        End Get
    End Property
    Private ReadOnly Property Col_UL() As Color
        Get
            If m_Mode = GH_ColourPickerMode.RGB Then
                Return BlendColours(Col_E, Col_H, Wt)
            Else
                Dim r, g, b As Double
                ' Full saturation and value at hue Wt gives the pure hue for the upper-left corner
                ' of the HSV field.
                HSV2RGB(Wt, 1, 1, r, g, b)
                Return Color.FromArgb(m_Alpha, _
                                      Convert.ToInt32(r * 255), _
                                      Convert.ToInt32(g * 255), _
                                      Convert.ToInt32(b * 255))
            End If
        End Get
    End Property
    Private ReadOnly Property Col_UR() As Color
        Get
            If m_Mode = GH_ColourPickerMode.RGB Then
                Return BlendColours(Col_F, Col_G, Wt)
            Else
                Return Color.FromArgb(m_Alpha, Color.White)
            End If
        End Get
    End Property
#End Region

#Region " Colour Functions "
    ''' <summary>
    ''' Simple linear colour interpolation.
    ''' </summary>
    ''' <param name="cA">Start Colour</param>
    ''' <param name="cB">End Colour</param>
    ''' <param name="t">Interpolation Pivot</param>
    ''' <returns>Blended Colour</returns>
    Public Function BlendColours(cA As Color, cB As Color, t As Single) As Color
        ' Linear interpolation per channel, alpha included. Converting one operand to Integer
        ' makes each difference signed, so a darker end colour yields a negative step. Results are
        ' clamped to 0..255, so t outside 0..1 extrapolates but stays valid, then rounded with
        ' ties to even; e.g. R 0 to 255 at t 0.5 gives 127.5, rounded to 128.
        Dim A, R, G, B As Single

        R = CSng((cA.R) + (t * (Convert.ToInt32(cB.R) - cA.R)))
        G = CSng((cA.G) + (t * (Convert.ToInt32(cB.G) - cA.G)))
        B = CSng((cA.B) + (t * (Convert.ToInt32(cB.B) - cA.B)))
        A = CSng((cA.A) + (t * (Convert.ToInt32(cB.A) - cA.A)))

        R = Math.Max(R, 0.0F)
        R = Math.Min(R, 255.0F)
        G = Math.Max(G, 0.0F)
        G = Math.Min(G, 255.0F)
        B = Math.Max(B, 0.0F)
        B = Math.Min(B, 255.0F)
        A = Math.Max(A, 0.0F)
        A = Math.Min(A, 255.0F)

        Return Color.FromArgb(Convert.ToInt32(A), Convert.ToInt32(R), _
                              Convert.ToInt32(G), Convert.ToInt32(B))
    End Function
    ''' <summary>
    ''' Simple linear colour interpolation using t=0.5.
    ''' </summary>
    ''' <param name="cA">Start Colour</param>
    ''' <param name="cB">End Colour</param>
    ''' <returns>Blended Colour</returns>
    Public Function AverageColours(cA As Color, cB As Color) As Color
        Return BlendColours(cA, cB, 0.5F)
    End Function
    ''' <summary>
    ''' Simple colour averaging function.
    ''' </summary>
    Public Function AverageColours(cA As Color, cB As Color, cC As Color, cD As Color) As Color
        ' Plain mean of four colours per channel, used for the centre of the RGB field gradient;
        ' converting the first operand keeps the sum in Integer arithmetic.
        Dim A, R, G, B As Single

        R = 0.25F * ((Convert.ToInt32(cA.R)) + cB.R + cC.R + cD.R)
        G = 0.25F * ((Convert.ToInt32(cA.G)) + cB.G + cC.G + cD.G)
        B = 0.25F * ((Convert.ToInt32(cA.B)) + cB.B + cC.B + cD.B)
        A = 0.25F * ((Convert.ToInt32(cA.A)) + cB.A + cC.A + cD.A)

        R = Math.Max(R, 0.0F)
        R = Math.Min(R, 255.0F)
        G = Math.Max(G, 0.0F)
        G = Math.Min(G, 255.0F)
        B = Math.Max(B, 0.0F)
        B = Math.Min(B, 255.0F)
        A = Math.Max(A, 0.0F)
        A = Math.Min(A, 255.0F)

        Return Color.FromArgb(Convert.ToInt32(A), Convert.ToInt32(R), _
                              Convert.ToInt32(G), Convert.ToInt32(B))
    End Function
#End Region

    ''' <summary>
    ''' Retrieve the region occupied by the colour field.
    ''' </summary>
    Public Function GetColourFieldRegion() As Rectangle
        ' Returns the field rectangle at its current depth, so the result moves whenever Wt
        ' changes.
        Return Me.ColourField
    End Function

#Region " Styling Rectangles "
    Private ReadOnly Property ColourField() As Rectangle
        Get
            ' The field slides diagonally from the front face (Wt 0, top-left at E) to the back
            ' face (Wt 1, top-left at H), moving right and up by the same amount. With depth 50
            ' and Wt 0.5 the offset is 25, so the field sits 25 pixels right of and 25 above E.
            Dim p_e = Me.E
            Dim p_h = Me.H

            Dim X As Integer = Convert.ToInt32(Wt * (p_h.X - p_e.X))

            Return New Rectangle(p_e.X + X, p_e.Y - X, Me.FieldSize, Me.FieldSize)
        End Get
    End Property
    ''' <summary>
    ''' A 9 by 9 square just outside the field's bottom-right corner; that corner travels from B at
    ''' Wt 0 to C at Wt 1, which is why SetColourGrip projects the mouse onto the line from B to C.
    ''' </summary>
    Private ReadOnly Property ColourFieldGrip() As Rectangle
        Get
            Dim rec = Me.ColourField
            rec.X = rec.Right
            rec.Y = rec.Bottom
            rec.Width = 9
            rec.Height = 9
            Return rec
        End Get
    End Property
    ''' <summary>
    ''' Pivot position inside the field: Ut runs left to right and Vt top to bottom, the same
    ''' mapping SetColourPivot inverts.
    ''' </summary>
    Private ReadOnly Property ColourFieldPivot() As Point
        Get
            Dim rec As Rectangle = Me.ColourField

            Dim x As Single = rec.X + Me.Ut * rec.Width
            Dim y As Single = rec.Y + Me.Vt * rec.Height

            Return New Point(Convert.ToInt32(x), Convert.ToInt32(y))
        End Get
    End Property

    ''' <summary>
    ''' Vertical strip 13 pixels wide, 20 pixels right of the back-top-right corner G and as tall as
    ''' the field.
    ''' </summary>
    Private ReadOnly Property AlphaField() As Rectangle
        Get
            Dim p_g = Me.G
            Return New Rectangle(p_g.X + 20, p_g.Y, 13, Me.FieldSize)
        End Get
    End Property
    Private ReadOnly Property AlphaGrip() As Rectangle
        Get
            Dim rec As Rectangle = AlphaField

            ' The 9-pixel grip travels over Height - 13 pixels starting 2 pixels in, so alpha 0
            ' sits at the top and 255 at the bottom; with FieldSize 200 the grip top moves from
            ' Y+2 to Y+189.
            Dim y As Integer = Convert.ToInt32((rec.Height - 13) * (Me.Alpha / 255.0F))
            Return New Rectangle(rec.X + 2, rec.Y + 2 + y, 9, 9)
        End Get
    End Property

    Private ReadOnly Property OriginalColourField() As Rectangle
        Get
            ' The swatch row starts 10 pixels below the front-bottom corner A; the new-colour
            ' swatch sits directly to the right of the original.
            Dim pt = Me.A
            Return New Rectangle(pt.X, pt.Y + 10, 20, 20)
        End Get
    End Property
    Private ReadOnly Property NewColourField() As Rectangle
        Get
            Dim rec As Rectangle = OriginalColourField

            rec.Offset(rec.Width, 0)

            Return rec
        End Get
    End Property

    Private ReadOnly Property RGBModeField() As Rectangle
        Get
            Dim rec As Rectangle = HSVModeField
            rec.Offset(-rec.Width, 0)
            Return rec
        End Get
    End Property
    ''' <summary>
    ''' The HSV button is right-aligned with the alpha strip and the RGB button sits immediately to
    ''' its left, both on the swatch row.
    ''' </summary>
    Private ReadOnly Property HSVModeField() As Rectangle
        Get
            Dim rec As Rectangle = OriginalColourField
            Dim alp As Rectangle = Me.AlphaField

            rec.X = alp.Right - rec.Width

            Return rec
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Converts 0..1 RGB to hue, saturation and value, each in 0..1. Value is the largest channel
    ''' and chroma is the spread between the largest and smallest. Black, white and any grey return
    ''' False, with hue and saturation 0.
    ''' </summary>
    Private Function RGB2HSV(red As Double, green As Double, blue As Double, _
                             ByRef hue As Double, ByRef sat As Double, ByRef lum As Double) As Boolean
        Dim l As Double = Lowest(red, green, blue)
        Dim h As Double = Highest(red, green, blue)
        Dim c As Double

        lum = h
        c = h - l

        ' h = 0 means black, and for inputs in 0..1, l = 1 means every channel is 1 (white);
        ' neither has a defined hue.
        If h = 0 OrElse l = 1 Then
            sat = 0
            hue = 0
            Return False
        End If

        If c = 0 Then
            sat = 0
            hue = 0
            Return False
        End If

        sat = c / h

        ' The sector is chosen by the largest channel, checking red first on ties, and the offset
        ' is divided by 6 to give a fraction of a turn. Example: (1, 0.5, 0) gives chroma 1,
        ' offset 0.5 and hue 0.5/6 ≈ 0.083 (30 degrees).
        If red = h Then
            hue = (green - blue) / c
        ElseIf green = h Then
            hue = 2 + (blue - red) / c
        Else
            hue = 4 + (red - green) / c
        End If
        hue = hue / 6

        ' Red-dominant colours with more blue than green give a negative offset, and adding 1
        ' wraps it; e.g. (1, 0, 0.5) gives -0.083, which becomes 0.917 (330 degrees).
        If hue < 0 Then
            hue = hue + 1
        End If

        Return True
    End Function
    ''' <summary>
    ''' Inverse of RGB2HSV using the six-sector method; saturation 0 returns grey at the given
    ''' value.
    ''' </summary>
    Private Function HSV2RGB(hue As Double, sat As Double, lum As Double, _
                             ByRef red As Double, ByRef green As Double, ByRef blue As Double) As Boolean
        If (sat = 0) Then
            red = lum
            green = lum
            blue = lum
            Return True
        End If

        ' Hue 1 (360 on the hue slider) is the same as hue 0, and wrapping keeps the sector index
        ' within 0..5. Hue is passed by value, so the caller's Wt is unchanged.
        If (hue >= 1) Then
            hue = 0
        End If


        ' Sector index and the fraction through it; p, q and t are the low, falling and rising
        ' channel levels. Example: hue 0.083, saturation 1 and value 1 give sector 0, f 0.5, p 0
        ' and t 0.5, so the result is (1, 0.5, 0), matching the RGB2HSV example.
        Dim h = Convert.ToInt32(Math.Floor(hue * 6))
        Dim f = hue * 6 - h
        Dim p = lum * (1 - sat)
        Dim q = lum * (1 - sat * f)
        Dim t = lum * (1 - sat * (1 - f))

        Select Case h
            Case 0
                red = lum
                green = t
                blue = p
            Case 1
                red = q
                green = lum
                blue = p
            Case 2
                red = p
                green = lum
                blue = t
            Case 3
                red = p
                green = q
                blue = lum
            Case 4
                red = t
                green = p
                blue = lum
            ' Covers sector 5, running from magenta back toward red.
            Case Else
                red = lum
                green = p
                blue = q
        End Select

        Return True
    End Function

    Private Function Lowest(A As Double, B As Double, C As Double) As Double
        Dim l As Double
        l = Math.Min(A, B)
        l = Math.Min(l, C)
        Return l
    End Function
    Private Function Highest(A As Double, B As Double, C As Double) As Double
        Dim l As Double
        l = Math.Max(A, B)
        l = Math.Max(l, C)
        Return l
    End Function

#Region " Drawing "
    ''' <summary>
    ''' All painting happens here, back to front: background fill, shaded box, colour field and
    ''' alpha strip, swatches, mode buttons, and finally the wireframe and pivot, so each later step
    ''' draws over the earlier ones.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        Dim baseBrush As New SolidBrush(Me.BackColor)
        e.Graphics.SmoothingMode = SmoothingMode.None
        e.Graphics.FillRectangle(baseBrush, e.ClipRectangle)
        baseBrush.Dispose()

        DrawSpaceBackGround(e)
        DrawColourField(e)
        DrawDefaultFields(e)
        DrawModeFields(e)
        DrawSpaceForeGround(e)

        ' The child sliders are refreshed after the surface is drawn so they repaint immediately
        ' along with it.
        Me.sldChannel1.Refresh()
        Me.sldChannel2.Refresh()
        Me.sldChannel3.Refresh()
    End Sub

    ''' <summary>
    ''' Shades the box interior with a path gradient over its six-sided outline, darkest toward the
    ''' hidden corner D and fully transparent at E, then draws the three hidden edges from D as
    ''' dashed lines.
    ''' </summary>
    Private Sub DrawSpaceBackGround(e As PaintEventArgs)
        Dim pathPen As New Pen(Color.FromArgb(100, Color.Black), 1)
        Dim guidePen As New Pen(Color.FromArgb(100, Color.Black), 1) With {.DashPattern = New Single() {2, 2}}
        Dim pathB1, pathB2, pathB3, pathT As Color
        Dim ptA, ptB, ptC, ptD, ptE, ptG, ptH As Point

        ptA = Me.A : ptB = Me.B : ptC = Me.C : ptD = Me.D : ptE = Me.E : ptG = Me.G : ptH = Me.H

        pathT = Color.FromArgb(0, Color.Black)
        pathB1 = Color.FromArgb(20, Color.Black)
        pathB2 = Color.FromArgb(50, Color.Black)
        pathB3 = Color.FromArgb(100, Color.Black)

        '  Draw the Base Boundries
        Dim pBase As New GraphicsPath
        pBase.AddLines({ptA, ptB, ptC, ptG, ptH, ptE})
        pBase.CloseAllFigures()

        Dim br As New PathGradientBrush({ptA, ptB, ptC, ptG, ptH, ptE}) With {.SurroundColors = {pathB1, pathB2, pathB3, pathB2, pathB1, pathT}, .CenterPoint = CType(ptD, PointF), .CenterColor = pathB3}
        e.Graphics.FillPath(br, pBase)
        pBase.Dispose()

        ' The horizontal and vertical hidden edges are drawn without antialiasing to stay crisp;
        ' only the diagonal edge from D to A is antialiased.
        e.Graphics.SmoothingMode = SmoothingMode.None

        e.Graphics.DrawLine(guidePen, ptD, ptC)
        e.Graphics.DrawLine(guidePen, ptD, ptH)

        e.Graphics.SmoothingMode = SmoothingMode.HighQuality

        e.Graphics.DrawLine(guidePen, ptD, ptA)

        pathPen.Dispose()
        guidePen.Dispose()
        br.Dispose()
    End Sub
    ''' <summary>
    ''' Draws the colour field with its depth grip, then the alpha strip and its grip; the depth
    ''' grip carries two small triangles in opposite corners.
    ''' </summary>
    Private Sub DrawColourField(e As PaintEventArgs)
        e.Graphics.SmoothingMode = SmoothingMode.None

        Dim rec As Rectangle = ColourField
        Dim grip As Rectangle = ColourFieldGrip

        Dim pGrip As New GraphicsPath
        pGrip.AddLines({New Point(grip.Left + 2, grip.Bottom - 1), _
                        New Point(grip.Left + 2, grip.Bottom - 5), _
                        New Point(grip.Left + 5, grip.Bottom - 1)})
        pGrip.CloseAllFigures()
        pGrip.AddLines({New Point(grip.Right - 1, grip.Top + 2), _
                        New Point(grip.Right - 1, grip.Top + 5), _
                        New Point(grip.Right - 4, grip.Top + 2)})
        pGrip.CloseAllFigures()

        ' A tiled checker texture is laid under the field only when the colour is translucent;
        ' translating the brush to the field origin keeps the pattern fixed to the field as it
        ' moves.
        If m_Alpha < 255 Then
            Dim bmpAlpha As Bitmap = My.Resources.Res_GUI.Alpha_Background_20x20
            Dim pBrush As New TextureBrush(bmpAlpha, WrapMode.Tile)
            pBrush.TranslateTransform(rec.X, rec.Y)
            e.Graphics.FillRectangle(pBrush, rec)
            pBrush.Dispose()
            bmpAlpha.Dispose()
        End If


        ' RGB mode fills the field with a four-corner path gradient whose centre is the average of
        ' the corners, approximating the bilinear blend that Colour computes.
        If m_Mode = GH_ColourPickerMode.RGB Then
            Dim ptLL = New Point(rec.Left, rec.Bottom)
            Dim ptLR = New Point(rec.Right, rec.Bottom)
            Dim ptUR = New Point(rec.Right, rec.Top)
            Dim ptUL = New Point(rec.Left, rec.Top)
            Dim ptMM = New Point((rec.Left + rec.Right) \ 2, (rec.Top + rec.Bottom) \ 2)

            Dim cLL = Col_LL
            Dim cLR = Col_LR
            Dim cUR = Col_UR
            Dim cUL = Col_UL
            Dim cMM = AverageColours(cLL, cLR, cUR, cUL)

            Dim br = New PathGradientBrush({ptLL, ptLR, ptUR, ptUL}) With {.SurroundColors = {cLL, cLR, cUR, cUL}, .CenterPoint = CType(ptMM, PointF), .CenterColor = cMM}
            e.Graphics.FillRectangle(br, rec)
            br.Dispose()
        Else
            ' HSV mode layers a horizontal gradient from pure hue to white (saturation) under a
            ' vertical one from transparent to black (value).
            Dim brs As New LinearGradientBrush(rec, Col_UL, Col_UR, LinearGradientMode.Horizontal)
            Dim brl As New LinearGradientBrush(rec, Color.FromArgb(0, Color.Black), Col_LL, LinearGradientMode.Vertical)

            e.Graphics.FillRectangle(brs, rec)
            e.Graphics.FillRectangle(brl, rec)

            brs.Dispose()
            brl.Dispose()
        End If

        e.Graphics.DrawRectangle(Pens.Black, rec)
        e.Graphics.FillRectangle(Brushes.White, grip)
        e.Graphics.FillPath(Brushes.Gray, pGrip)
        e.Graphics.DrawRectangle(Pens.Black, grip)

        Dim rAlp As Rectangle = AlphaField

        ' The rendering origin is set to the strip's corner so the hatch pattern lines up with it;
        ' the overlaid gradient runs from transparent at the top to black at the bottom, matching
        ' alpha 0 to 255 in AlphaGrip.
        Dim brkA = New HatchBrush(HatchStyle.LargeCheckerBoard, Color.FromArgb(250, 250, 250), Color.FromArgb(220, 220, 220))
        Dim brlA = New LinearGradientBrush(rAlp, Color.FromArgb(0, Color.Black), Color.Black, LinearGradientMode.Vertical)
        e.Graphics.RenderingOrigin = New Point(rAlp.Location.X + 1, rAlp.Location.Y + 1)
        e.Graphics.FillRectangle(brkA, rAlp)
        e.Graphics.FillRectangle(brlA, rAlp)
        e.Graphics.DrawRectangle(Pens.Black, rAlp)

        Dim alpGrip As Rectangle = AlphaGrip
        e.Graphics.FillRectangle(Brushes.White, alpGrip)
        e.Graphics.DrawRectangle(Pens.Black, alpGrip)

        pGrip.Dispose()
        brkA.Dispose()
        brlA.Dispose()
    End Sub
    ''' <summary>
    ''' The left swatch shows the original colour and the right swatch the current Colour.
    ''' </summary>
    Private Sub DrawDefaultFields(e As PaintEventArgs)
        Dim rectOrg As Rectangle = OriginalColourField
        Dim rectNew As Rectangle = NewColourField

        DrawColourSquare(rectOrg, m_Original, e.Graphics)
        DrawColourSquare(rectNew, Colour, e.Graphics)
    End Sub
    ''' <summary>
    ''' Highlights the active mode button behind its icon. Width and height are reduced by one
    ''' because DrawRectangle covers one pixel beyond the rectangle's size, which keeps the outline
    ''' inside the 20 by 20 button.
    ''' </summary>
    Private Sub DrawModeFields(e As PaintEventArgs)
        Dim recRGB As Rectangle = Me.RGBModeField
        Dim recHSV As Rectangle = Me.HSVModeField
        Dim bkBrush As New SolidBrush(Color.FromArgb(150, 120, 120, 220))
        Dim bkPen As New Pen(Color.FromArgb(50, 50, 150))

        Select Case Me.Mode
            Case GH_ColourPickerMode.RGB
                recRGB.Width -= 1
                recRGB.Height -= 1
                e.Graphics.FillRectangle(bkBrush, recRGB)
                e.Graphics.DrawRectangle(bkPen, recRGB)

            Case GH_ColourPickerMode.HSV
                recHSV.Width -= 1
                recHSV.Height -= 1
                e.Graphics.FillRectangle(bkBrush, recHSV)
                e.Graphics.DrawRectangle(bkPen, recHSV)
        End Select

        ' Icons are drawn at their own pixel size from each button's corner, so the shrunken
        ' highlight rectangle does not affect them.
        Dim bmpRGB As Bitmap = My.Resources.Res_GUI.Colour_Mode_RGB_20x20
        e.Graphics.DrawImage(bmpRGB, recRGB.X, recRGB.Y, bmpRGB.Width, bmpRGB.Height)
        bmpRGB.Dispose()

        Dim bmpHSV As Bitmap = My.Resources.Res_GUI.Colour_Mode_HSV_20x20
        e.Graphics.DrawImage(bmpHSV, recHSV.X, recHSV.Y, bmpHSV.Width, bmpHSV.Height)
        bmpHSV.Dispose()

        bkBrush.Dispose()
        bkPen.Dispose()
    End Sub
    ''' <summary>
    ''' Draws a swatch over a checkerboard so translucency is visible, with a white inner border, a
    ''' black outer border and a small triangle mark in the bottom-right corner in each of those
    ''' colours.
    ''' </summary>
    Private Sub DrawColourSquare(rec As Rectangle, colour As Color, g As Graphics)
        g.SmoothingMode = Drawing2D.SmoothingMode.None

        Dim brk = New HatchBrush(HatchStyle.LargeCheckerBoard, Color.FromArgb(250, 250, 250), Color.FromArgb(220, 220, 220))
        Dim brs = New SolidBrush(colour)

        g.FillRectangle(brk, rec)
        g.FillRectangle(brs, rec)

        ' Shrinking by one pixel places the white border inside the black one, which is drawn
        ' after inflating back.
        rec.Inflate(-1, -1)

        g.SmoothingMode = Drawing2D.SmoothingMode.None
        g.DrawRectangle(Pens.White, rec)

        g.SmoothingMode = SmoothingMode.HighQuality

        g.FillPolygon(Brushes.White, New PointF() {
                                                    New PointF(rec.Right - 3.5F, rec.Bottom), _
                                                    New PointF(rec.Right, rec.Bottom - 3.5F), _
                                                    New PointF(rec.Right, rec.Bottom)
                                                   })

        rec.Inflate(1, 1)

        g.SmoothingMode = SmoothingMode.None
        g.DrawRectangle(Pens.Black, rec)

        g.SmoothingMode = SmoothingMode.HighQuality
        g.FillPolygon(Brushes.Black, New PointF() {
                                                    New PointF(rec.Right - 3.2F, rec.Bottom), _
                                                    New PointF(rec.Right, rec.Bottom - 3.2F), _
                                                    New PointF(rec.Right, rec.Bottom)
                                                   })

        brk.Dispose()
        brs.Dispose()
    End Sub
    ''' <summary>
    ''' Draws the box outline solid, the front-face edges E-F-B and the edge F-G lighter, then the
    ''' crosshair at the pivot.
    ''' </summary>
    Private Sub DrawSpaceForeGround(e As PaintEventArgs)
        Dim pathPen As New Pen(Color.Black, 1)
        Dim guidePen As New Pen(Color.FromArgb(100, Color.Black), 1)
        Dim basePen As New Pen(Color.FromArgb(100, Color.Black), 1) With {.DashPattern = New Single() {2, 2}}

        '  Solid DrawSpace Boding Box around colour field
        e.Graphics.SmoothingMode = SmoothingMode.None
        e.Graphics.DrawLines(pathPen, {A, B, C, G, H, Me.E, A})
        e.Graphics.DrawLines(guidePen, {Me.E, F, B})
        e.Graphics.SmoothingMode = SmoothingMode.HighQuality
        ' The diagonal edges B-C and E-H are redrawn antialiased over the aliased outline.
        e.Graphics.DrawLine(pathPen, B, C)
        e.Graphics.DrawLine(guidePen, F, G)
        e.Graphics.DrawLine(pathPen, Me.E, H)

        '  Gripping Pivot point
        Dim pivot As Point = ColourFieldPivot
        ' Four 2 by 5 bars surround the pivot with a 3-pixel gap on each side, so the selected
        ' point stays visible under the crosshair.
        Dim rT As New Rectangle(pivot.X - 1, pivot.Y - 8, 2, 5)
        Dim rL As New Rectangle(pivot.X - 8, pivot.Y - 1, 5, 2)
        Dim rB As New Rectangle(pivot.X - 1, pivot.Y + 3, 2, 5)
        Dim rR As New Rectangle(pivot.X + 3, pivot.Y - 1, 5, 2)

        e.Graphics.SmoothingMode = SmoothingMode.None
        e.Graphics.FillRectangle(Brushes.White, rT)
        e.Graphics.FillRectangle(Brushes.White, rL)
        e.Graphics.FillRectangle(Brushes.White, rB)
        e.Graphics.FillRectangle(Brushes.White, rR)
        e.Graphics.DrawRectangle(Pens.Black, rT)
        e.Graphics.DrawRectangle(Pens.Black, rL)
        e.Graphics.DrawRectangle(Pens.Black, rB)
        e.Graphics.DrawRectangle(Pens.Black, rR)

        pathPen.Dispose()
        guidePen.Dispose()
        basePen.Dispose()
    End Sub
    ''' <summary>
    ''' Left empty because all drawing happens in OnPaintBackground; not calling the base also means
    ''' the base implementation, which raises the Paint event, does not run.
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
    End Sub

    ''' <summary>
    ''' The background fill uses BackColor, so the whole surface is redrawn.
    ''' </summary>
    Private Sub GH_ColourPicker_BackColorChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.BackColorChanged
        Refresh()
    End Sub
    Private Sub GH_ColourPicker_ClientSizeChanged(sender As Object, e As System.EventArgs) Handles Me.ClientSizeChanged
        Refresh()
    End Sub
#End Region

#Region " User Input "
    ''' <summary>
    ''' Maps the mouse to depth. Rhino's Line.ClosestParameter gives the position of the nearest
    ''' point along B to C (0 at B, 1 at C, beyond either end outside that range), which is clamped
    ''' to 0..1 and stored as Wt. Returns False when the value is unchanged, so callers can skip
    ''' repainting and events.
    ''' </summary>
    Private Function SetColourGrip(nPt As Point) As Boolean
        Dim pA As New Rhino.Geometry.Point3d(B.X, B.Y, 0.0)
        Dim pB As New Rhino.Geometry.Point3d(C.X, C.Y, 0.0)
        Dim nP As New Rhino.Geometry.Point3d(nPt.X, nPt.Y, 0.0)
        Dim nT As Double = 0.0

        Dim cV As New Rhino.Geometry.Line(pA, pB)
        nT = cV.ClosestParameter(nP)

        nT = Math.Max(nT, 0.0)
        nT = Math.Min(nT, 1.0)

        If Me.Wt = nT Then Return False 'Nothing's changed.

        Me.Wt = Convert.ToSingle(nT)

        SetChannelSliders()

        Return True
    End Function
    ''' <summary>
    ''' Converts a point to fractions of the field, clamped to 0..1, so dragging outside the field
    ''' pins the pivot to its edge. Example: a field at X 35 with width 200 and a click at X 135
    ''' gives Ut 0.5.
    ''' </summary>
    Private Function SetColourPivot(nPt As Point) As Boolean
        Dim rF As Rectangle = ColourField
        Dim pt As Point = nPt

        Dim tX As Double = CDbl(pt.X - rF.X) / CDbl(rF.Width)
        Dim tY As Double = CDbl(pt.Y - rF.Y) / CDbl(rF.Height)

        tX = Math.Max(tX, 0.0)
        tX = Math.Min(tX, 1.0)
        tY = Math.Max(tY, 0.0)
        tY = Math.Min(tY, 1.0)

        If Me.Ut = tX AndAlso Me.Vt = tY Then Return False 'Nothing's changed.

        Me.Ut = Convert.ToSingle(tX)
        Me.Vt = Convert.ToSingle(tY)

        SetChannelSliders()

        Return True
    End Function
    ''' <summary>
    ''' Maps the vertical position to alpha over the strip inset by 6 pixels at each end, roughly
    ''' the travel of the grip's centre. With FieldSize 200 the span is 188 pixels, so a point 100
    ''' pixels below the strip top gives 94/188 = 0.5, then 127.5, which Convert.ToByte rounds to
    ''' 128.
    ''' </summary>
    Private Function SetAlphaPivot(nPt As Point) As Boolean
        Dim rA As Rectangle = AlphaField
        Dim pt As Point = nPt

        rA.Y += 6
        rA.Height -= 12

        Dim tA As Double = CDbl(pt.Y - rA.Y) / CDbl(rA.Height)
        tA = Math.Max(tA, 0.0)
        tA = Math.Min(tA, 1.0)
        tA *= 255.0

        Dim nA As Byte = Convert.ToByte(tA)

        If Me.Alpha = nA Then Return False 'Nothing changed

        Me.Alpha = nA

        SetChannelSliders()

        Return True
    End Function

    ''' <summary>
    ''' Pushes the coordinates into the sliders in display units, the inverse of
    ''' ParseChannelSliders. In RGB, channel 1 is red from 1 - Vt, channel 2 green from Ut and
    ''' channel 3 blue from Wt, each times 255. In HSV, hue is Wt times 360, saturation 1 - Ut and
    ''' value 1 - Vt. Example: Vt 0.2 shows red as 204.
    ''' </summary>
    Private Sub SetChannelSliders()
        Select Case m_Mode
            Case GH_ColourPickerMode.RGB
                sldChannel1.Value = (1.0 - Vt) * 255.0
                sldChannel2.Value = Ut * 255.0F
                sldChannel3.Value = Wt * 255.0F

            Case GH_ColourPickerMode.HSV
                sldChannel1.Value = Wt * 360.0F
                sldChannel2.Value = 1.0 - Ut
                sldChannel3.Value = 1.0 - Vt
        End Select
    End Sub
    ''' <summary>
    ''' Reads the slider values back into coordinates, reversing the mapping of SetChannelSliders
    ''' for the current mode.
    ''' </summary>
    Private Sub ParseChannelSliders()
        Select Case m_Mode
            Case GH_ColourPickerMode.RGB
                Ut = sldChannel2.ValueF / 255.0F
                Vt = 1.0F - sldChannel1.ValueF / 255.0F
                Wt = sldChannel3.ValueF / 255.0F

            Case GH_ColourPickerMode.HSV
                Ut = 1.0F - sldChannel2.ValueF
                Vt = 1.0F - sldChannel3.ValueF
                Wt = sldChannel1.ValueF / 360.0F
        End Select
    End Sub

#Region " Mouse "
    ''' <summary>
    ''' Handles a left press by hit-testing the buttons, swatch, grip, field and alpha strip in that
    ''' order and acting on the first match. A press of any button also raises GotFocus on this
    ''' control when it is not focused.
    ''' </summary>
    Private Sub GH_ColourPicker_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown
        If Not (Me.Focused) Then
            Dim ea_focus As New EventArgs()
            InvokeGotFocus(Me, ea_focus)
        End If

        Select Case e.Button
            Case MouseButtons.Left
                Dim recField As Rectangle
                Dim oldColor As Color
                Dim newColor As Color

                '  RGB mode
                If Me.RGBModeField.Contains(e.Location) Then
                    If Me.Mode = GH_ColourPickerMode.RGB Then Return

                    ' The colour is read before SetMode because Colour decodes the coordinates
                    ' according to the mode; SetColour then re-encodes it for the new mode.
                    ' Switching mode raises no ColourChanged.
                    oldColor = Me.Colour
                    Me.SetMode(GH_ColourPickerMode.RGB)
                    Me.SetColour(oldColor, False)
                    Me.SetChannelSliders()
                    Me.Refresh()
                    Return
                End If
                '  HSV mode
                If Me.HSVModeField.Contains(e.Location) Then
                    If Me.Mode = GH_ColourPickerMode.HSV Then Return

                    newColor = Me.Colour
                    Me.SetMode(GH_ColourPickerMode.HSV)
                    Me.SetColour(newColor, False)
                    Me.SetChannelSliders()
                    Me.Refresh()
                    Return
                End If

                '  Sample original color
                If OriginalColourField.Contains(e.Location) Then
                    ' Restores the original colour at once; the flag makes MouseUp follow with a
                    ' semipermanent event.
                    m_bSampleOriginal = True
                    SetColour(m_Original, False)
                    Refresh()
                    OnColourChanged(GH_ColourPickerEventType.dynamic)
                    Return
                End If

                '  Colour Grip.
                If ColourFieldGrip.Contains(e.Location) Then
                    ' The grip only starts a drag; depth changes on the following MouseMove
                    ' events.
                    m_bDragGrip = True
                    Return
                End If

                '  Colour Field.
                If ColourField.Contains(e.Location) Then
                    ' A click in the field moves the pivot immediately and then continues as a
                    ' drag.
                    SetColourPivot(e.Location)
                    Refresh()
                    OnColourChanged(GH_ColourPickerEventType.dynamic)
                    m_bDragPivot = True
                    Return
                End If

                '  Alpha Field.
                recField = AlphaField
                ' The alpha hit area is widened by 5 pixels on every side so the narrow strip is
                ' easier to hit.
                recField.Inflate(5, 5)
                If recField.Contains(e.Location) Then
                    SetAlphaPivot(e.Location)
                    Refresh()
                    OnColourChanged(GH_ColourPickerEventType.dynamic)
                    m_bDragAlpha = True
                    Return
                End If
        End Select
    End Sub
    ''' <summary>
    ''' While the left button is held, applies the active drag. Each setter returns False when the
    ''' clamped value is unchanged, so the repaint and dynamic event are skipped for moves that
    ''' change nothing, such as dragging beyond an edge.
    ''' </summary>
    Private Sub GH_ColourPicker_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
        If (e.Button = MouseButtons.Left) Then
            If (m_bDragGrip) Then
                If (Not SetColourGrip(e.Location)) Then Return

                Refresh()
                OnColourChanged(GH_ColourPickerEventType.dynamic)

                Return
            End If

            If (m_bDragPivot) Then
                If (Not SetColourPivot(e.Location)) Then Return

                Refresh()
                OnColourChanged(GH_ColourPickerEventType.dynamic)

                Return
            End If

            If (m_bDragAlpha) Then
                If (Not SetAlphaPivot(e.Location)) Then Return

                Refresh()
                OnColourChanged(GH_ColourPickerEventType.dynamic)

                Return
            End If
        End If
    End Sub
    Private Sub GH_ColourPicker_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
        ' Ends any interaction started in MouseDown with a single semipermanent event, then clears
        ' every drag flag so later moves do nothing.
        If (m_bDragAlpha Or m_bDragGrip Or m_bDragPivot Or m_bSampleOriginal) Then OnColourChanged(GH_ColourPickerEventType.semipermanent)

        m_bDragPivot = False : m_bDragGrip = False : m_bDragAlpha = False : m_bSampleOriginal = False
    End Sub
#End Region

#Region " Focus Forwarding "
    ''' <summary>
    ''' Focus on a slider is reported as GotFocus on the picker itself.
    ''' </summary>
    Private Sub sldChannel1_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles sldChannel1.GotFocus
        Me.InvokeGotFocus(Me, New EventArgs)
    End Sub
    Private Sub sldChannel2_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles sldChannel2.GotFocus
        Me.InvokeGotFocus(Me, New EventArgs)
    End Sub
    Private Sub sldChannel3_GotFocus(ByVal sender As Object, ByVal e As EventArgs) Handles sldChannel3.GotFocus
        Me.InvokeGotFocus(Me, New EventArgs)
    End Sub
#End Region

#Region " Sliders "
    ''' <summary>
    ''' Each slider change rewrites all three coordinates from the sliders and repaints. It raises
    ''' dynamic while the slider reports an intermediate value and semipermanent otherwise.
    ''' </summary>
    Private Sub sldChannel1_ValueChanged(sender As Object, e As Base.GH_SliderEventArgs) Handles sldChannel1.ValueChanged
        ParseChannelSliders()
        Me.Refresh()

        If (e.Intermediate) Then
            OnColourChanged(GH_ColourPickerEventType.dynamic)
        Else
            OnColourChanged(GH_ColourPickerEventType.semipermanent)
        End If
    End Sub
    Private Sub sldChannel2_ValueChanged(sender As Object, e As Base.GH_SliderEventArgs) Handles sldChannel2.ValueChanged
        ParseChannelSliders()
        Me.Refresh()

        If (e.Intermediate) Then
            OnColourChanged(GH_ColourPickerEventType.dynamic)
        Else
            OnColourChanged(GH_ColourPickerEventType.semipermanent)
        End If
    End Sub
    Private Sub sldChannel3_ValueChanged(sender As Object, e As Base.GH_SliderEventArgs) Handles sldChannel3.ValueChanged
        ParseChannelSliders()
        Me.Refresh()

        If (e.Intermediate) Then
            OnColourChanged(GH_ColourPickerEventType.dynamic)
        Else
            OnColourChanged(GH_ColourPickerEventType.semipermanent)
        End If
    End Sub
#End Region
#End Region

    ''' <summary>
    ''' Mirrors the control's Enabled state onto the channel labels and sliders.
    ''' </summary>
    Private Sub GH_ColourPicker_EnabledChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.EnabledChanged

        Me.lblChannel1.Enabled = Me.Enabled
        Me.lblChannel2.Enabled = Me.Enabled
        Me.lblChannel3.Enabled = Me.Enabled

        Me.sldChannel1.Enabled = Me.Enabled
        Me.sldChannel2.Enabled = Me.Enabled
        Me.sldChannel3.Enabled = Me.Enabled

    End Sub

    ''' <summary>
    ''' The mode is persisted each time focus leaves the picker.
    ''' </summary>
    Private Sub GH_ColourPicker_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.LostFocus
        SaveStickyUserSettings()
    End Sub
End Class

#Region " Enumerated Types "
#End Region
End Namespace
