' Implements a self-drawn horizontal slider over a Decimal domain, with its own layout, rounding,
' input handling and painting. Every write to the value (property setters, mouse drags, arrow keys
' or accepted text) goes through FixValue, which rounds to the accuracy mode and clamps into
' [minimum, maximum] before ValueChanged is raised. Grip, Rail and Ticks turn the domain, padding
' and a cached grip width into screen geometry, and the mouse and render code both read from them.
' The host must forward its mouse and key events to MouseDown, MouseMove, MouseUp and KeyDown, and
' call Render from its paint code. Render draws background, shadows, ticks, rail, grip and border
' in that order, and an optional delegate may draw after each pass.
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.ComponentModel
Imports Grasshopper.GUI.Canvas
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.Base

  ''' <summary>
  ''' Provides a slider class that is not bound to Grasshopper.
  ''' </summary>
  Public Class GH_SliderBase
    Inherits GH_TextBoxInputBase
    ''' <summary>
    ''' Colours default to system colours, so an unstyled slider follows the Windows theme; the
    ''' shadow colour is the only fixed one, black at alpha 30.
    ''' </summary>
    Private m_colorBack As Color = SystemColors.Control
    Private m_colorEdge As Color = SystemColors.ControlText
    Private m_colorGripTop As Color = SystemColors.Window
    Private m_colorGripBottom As Color = SystemColors.Window
    Private m_colorGripEdge As Color = SystemColors.ControlText
    Private m_colorGripText As Color = SystemColors.ControlText
    Private m_colorRailFull As Color = SystemColors.Highlight
    Private m_colorRailEmpty As Color = SystemColors.Control
    Private m_colorRailDark As Color = SystemColors.ControlDark
    Private m_colorRailLight As Color = SystemColors.ControlLightLight
    Private m_colorShadows As Color = Color.FromArgb(30, Color.Black)

    ''' <summary>
    ''' Shadow band width for each side; the default 5,5,0,0 shades only the left and top edges,
    ''' because RenderShadow skips any side whose width is not positive.
    ''' </summary>
    Private m_shadows As Padding = New Padding(5, 5, 0, 0)
    ''' <summary>
    ''' Inset from Bounds that limits how far the grip can travel; Grip and Rail both subtract it,
    ''' so the grip never overlaps the outer edge.
    ''' </summary>
    Private m_padding As Padding = New Padding(2, 2, 2, 2)

    ''' <summary>
    ''' Composite format string whose {0} receives the formatted number, so a mask such as "{0} mm"
    ''' turns 0.25 into "0.25 mm".
    ''' </summary>
    Private m_mask As String = "{0}"
    Private m_railDisplay As GH_SliderRailDisplay = GH_SliderRailDisplay.Simple
    Private m_gripDisplay As GH_SliderGripDisplay = GH_SliderGripDisplay.Numeric
    Private m_tickDisplay As GH_SliderTickDisplay = GH_SliderTickDisplay.Simple
    Private m_drawBackground As Boolean = True
    Private m_drawShadows As Boolean = True
    Private m_drawBorder As Boolean = True
    ''' <summary>
    ''' With 11 ticks and a frequency of 5, ticks 0, 5 and 10 are drawn long, which marks both ends
    ''' and the centre.
    ''' </summary>
    Private m_tickCount As Integer = 11
    Private m_tickFrequency As Integer = 5
    ''' <summary>
    ''' Cached grip width in pixels; -1 marks it as stale. GripWidth recomputes it whenever it is
    ''' not positive, and ClearDisplayCache resets it after any change to font, mask, accuracy,
    ''' digits, domain, padding or bounds.
    ''' </summary>
    Private m_gripWidth As Integer = -1

    ''' <summary>
    ''' The default domain is 0 to 1 with a value of 0.25, shown with two decimal places.
    ''' </summary>
    Private m_min As Decimal = 0
    Private m_max As Decimal = 1
    Private m_val As Decimal = 0.25D
    Private m_type As GH_SliderAccuracy = GH_SliderAccuracy.Float
    Private m_digits As Byte = 2

    ''' <summary>
    ''' When False, OnValueChanged still runs but raises no event, so values can be updated without
    ''' notifying listeners.
    ''' </summary>
    Private m_raiseevents As Boolean = True

    ''' <summary>
    ''' Largest DistanceTo result at which MouseMove lets a snap range pull the value. At the
    ''' default of 0 no snapping happens, because the final test is a strict less-than.
    ''' </summary>
    Private _SnapDistance As Decimal
    ''' <summary>
    ''' Filled only by SetSnapRanges, already sorted and merged; MouseMove snaps against it and
    ''' RenderSingleRail draws it as thick marks on the rail.
    ''' </summary>
    Private ReadOnly _snapRanges As New List(Of SliderSnapRange)

    ''' <summary>
    ''' Raised with the new value and an intermediate flag that is True only for updates while a
    ''' drag is in progress.
    ''' </summary>
    Public Event ValueChanged(ByVal sender As Object, ByVal e As GH_SliderEventArgs)

#Region "Properties"

    <Category("Colours")>
    Public Property ControlBackColour() As Color
      Get
        Return m_colorBack
      End Get
      Set(ByVal value As Color)
        m_colorBack = value
      End Set
    End Property

    <Category("Colours")>
    Public Property ControlEdgeColour() As Color
      Get
        Return m_colorEdge
      End Get
      Set(ByVal value As Color)
        m_colorEdge = value
      End Set
    End Property

    <Category("Colours")>
    Public Property ControlShadowColour() As Color
      Get
        Return m_colorShadows
      End Get
      Set(ByVal value As Color)
        m_colorShadows = value
      End Set
    End Property

    <Category("Colours")>
    Public Property GripTopColour() As Color
      Get
        Return m_colorGripTop
      End Get
      Set(ByVal value As Color)
        m_colorGripTop = value
      End Set
    End Property

    <Category("Colours")>
    Public Property GripBottomColour() As Color
      Get
        Return m_colorGripBottom
      End Get
      Set(ByVal value As Color)
        m_colorGripBottom = value
      End Set
    End Property

    <Category("Colours")>
    Public Property GripEdgeColour() As Color
      Get
        Return m_colorGripEdge
      End Get
      Set(ByVal value As Color)
        m_colorGripEdge = value
      End Set
    End Property

    <Category("Colours")>
    Public Property TextColour() As Color
      Get
        Return m_colorGripText
      End Get
      Set(ByVal value As Color)
        m_colorGripText = value
      End Set
    End Property

    <Category("Colours")>
    Public Property RailFullColour() As Color
      Get
        Return m_colorRailFull
      End Get
      Set(ByVal value As Color)
        m_colorRailFull = value
      End Set
    End Property

    <Category("Colours")>
    Public Property RailEmptyColour() As Color
      Get
        Return m_colorRailEmpty
      End Get
      Set(ByVal value As Color)
        m_colorRailEmpty = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the color used to draw the dark edges of the slider rail.
    ''' </summary>
    Public Property RailDarkColour() As Color
      Get
        Return m_colorRailDark
      End Get
      Set(ByVal value As Color)
        m_colorRailDark = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the color used to draw the bright edges of the slider rail.
    ''' </summary>
    Public Property RailBrightColour() As Color
      Get
        Return m_colorRailLight
      End Get
      Set(ByVal value As Color)
        m_colorRailLight = value
      End Set
    End Property


    ''' <summary>
    ''' Gets or sets the font used to draw slider values.
    ''' </summary>
    <Category("Display")>
    Public Overrides Property Font() As Font
      Get
        Return MyBase.Font
      End Get
      Set(ByVal value As Font)
        MyBase.Font = value
        ' The numeric grip width is measured with this font, so the cached width must be dropped.
        ClearDisplayCache()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the formatting mask used for displaying values.
    ''' </summary>
    <Category("Display")>
    Public Property FormatMask() As String
      Get
        Return m_mask
      End Get
      Set(ByVal value As String)
        m_mask = value
        ' The mask is part of the text that GripWidth measures, so changing it invalidates the
        ' cached width.
        ClearDisplayCache()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the rendering mode for the slider rail.
    ''' </summary>
    <Category("Display")>
    Public Property RailDisplay() As GH_SliderRailDisplay
      Get
        Return m_railDisplay
      End Get
      Set(ByVal value As GH_SliderRailDisplay)
        m_railDisplay = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the rendering mode for the slider grip.
    ''' </summary>
    <Category("Display")>
    Public Property GripDisplay() As GH_SliderGripDisplay
      Get
        Return m_gripDisplay
      End Get
      Set(ByVal value As GH_SliderGripDisplay)
        m_gripDisplay = value
        ' Each grip mode has a different width (measured text, 8 or 16), so the cache must be
        ' recomputed.
        ClearDisplayCache()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the rendering mode for the slider ticks.
    ''' </summary>
    <Category("Display")>
    Public Property TickDisplay() As GH_SliderTickDisplay
      Get
        Return m_tickDisplay
      End Get
      Set(ByVal value As GH_SliderTickDisplay)
        m_tickDisplay = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether the background should be filled with the background
    ''' color.
    ''' </summary>
    Public Property DrawControlBackground() As Boolean
      Get
        Return m_drawBackground
      End Get
      Set(ByVal value As Boolean)
        m_drawBackground = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether the control's border should be drawn.
    ''' </summary>
    Public Property DrawControlBorder() As Boolean
      Get
        Return m_drawBorder
      End Get
      Set(ByVal value As Boolean)
        m_drawBorder = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether the control's shadows should be drawn.
    ''' </summary>
    Public Property DrawControlShadows() As Boolean
      Get
        Return m_drawShadows
      End Get
      Set(ByVal value As Boolean)
        m_drawShadows = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the number of ticks on the slider track. This property is not
    ''' used if <see cref="TickDisplay"/> is set to None.
    ''' </summary>
    ''' <remarks>Negative values are not allowed.</remarks>
    <Category("Display")>
    Public Property TickCount() As Integer
      Get
        Return m_tickCount
      End Get
      Set(ByVal value As Integer)
        ' Negative counts are stored as 0, which makes Ticks return an empty list and RenderTicks
        ' draw nothing.
        m_tickCount = Math.Max(value, 0)
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the frequency of the longer ticks on the slider.
    ''' A frequency of 0 means all ticks are drawn short. A frequency f > 0 means every
    ''' f-th tick is drawn longer.
    ''' </summary>
    <Category("Display")>
    Public Property TickFrequency() As Integer
      Get
        Return m_tickFrequency
      End Get
      Set(ByVal value As Integer)
        ' Clamped to 0 or more; RenderSingleTicks reads 0 as all short and 1 as all long.
        m_tickFrequency = Math.Max(value, 0)
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets how much space to leave for the slider's shadows.
    ''' </summary>
    <Category("Display")>
    Public Property ShadowSize() As Padding
      Get
        Return m_shadows
      End Get
      Set(ByVal value As Padding)
        m_shadows = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the layout rectangle for the slider.
    ''' </summary>
    <CategoryAttribute("Layout")> _
    Public Overrides Property Bounds() As System.Drawing.Rectangle
      Get
        Return MyBase.Bounds
      End Get
      Set(ByVal value As System.Drawing.Rectangle)
        ' An unchanged rectangle keeps the cached grip width, so repeated layout passes do not
        ' force text measuring.
        If MyBase.Bounds = value Then
          Exit Property
        End If
        MyBase.Bounds = value
        ClearDisplayCache()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the internal padding for the slider control.
    ''' </summary>
    <CategoryAttribute("Layout")> _
    Public Property Padding() As Padding
      Get
        Return m_padding
      End Get
      Set(ByVal value As Padding)
        m_padding = value
        ClearDisplayCache()
      End Set
    End Property

    ''' <summary>
    ''' Gets the width of the slider grip.
    ''' </summary>
    <CategoryAttribute("Layout")> _
    Public ReadOnly Property GripWidth() As Integer
      Get
        ' A positive value is a cached result from an earlier call.
        If (m_gripWidth > 0) Then
          Return m_gripWidth
        End If

        Select Case m_gripDisplay

          Case GH_SliderGripDisplay.Numeric
            ' The grip must fit the widest text it can show, so the formatted minimum and maximum
            ' are both measured.
            Dim tokens As New List(Of String)
            tokens.Add(FormatGripText(m_mask, m_type, m_digits, m_min))
            tokens.Add(FormatGripText(m_mask, m_type, m_digits, m_max))

            ' For Float sliders a third sample is the minimum plus 1000/375 (about 2.667), rounded
            ' to the decimal places; with a minimum of 0 and 2 digits it adds the token "2.67".
            Dim dbl As Double = Convert.ToDouble(m_min)
            If m_type = GH_SliderAccuracy.Float Then
              Dim sample As Double = Math.Round(dbl + (1000 / 375), m_digits) 'Roll a dice.
              tokens.Add(FormatGripText(m_mask, m_type, m_digits, sample))
            End If
            m_gripWidth = 0

            For Each token As String In tokens
              ' Empty or one-character tokens are padded to two characters, so the grip is never
              ' narrower than two glyphs.
              If (token.Length = 0) Then
                token = "XX"
              End If
              If (token.Length = 1) Then
                token += "X"
              End If

              Dim tokenSize As Size = Size.Ceiling(GH_FontServer.MeasureString(token, Font))
              m_gripWidth = Math.Max(m_gripWidth, tokenSize.Width)
            Next
            ' Four extra pixels leave a margin around the widest token.
            m_gripWidth += 4

          ' Shape and None grips use a fixed width of 8 pixels and ShapeAndText uses 16; for shape
          ' grips the same number is also used as the height in Grip.
          Case GH_SliderGripDisplay.Shape, GH_SliderGripDisplay.None
            m_gripWidth = 8

          Case GH_SliderGripDisplay.ShapeAndText
            m_gripWidth = 16

        End Select

        Return m_gripWidth
      End Get
    End Property

    ''' <summary>
    ''' Gets the bounding rectangle for the GUI grip.
    ''' </summary>
    Public ReadOnly Property Grip() As RectangleF
      Get
        ' The grip's left edge moves linearly across rw pixels. With Bounds X=0, Width=200,
        ' padding 2 and gw=40, rw is 156, and a value of 0.25 in the domain 0..1 gives a grip from
        ' x=41 to x=81.
        Dim gw As Integer = Me.GripWidth
        Dim rw As Integer = Me.Bounds.Width - (gw + m_padding.Horizontal)

        ' Widens a zero-width domain first, so the division on the next line never divides by
        ' zero.
        EnsureValidDomain()
        Dim pc As Double = Convert.ToDouble((m_val - m_min) / (m_max - m_min))
        Dim grip_l As Double = Me.Bounds.X + m_padding.Left + (pc * rw)
        Dim grip_r As Double = grip_l + gw
        Dim grip_t As Double = Me.Bounds.Top + m_padding.Top
        Dim grip_b As Double = Me.Bounds.Bottom - m_padding.Bottom

        ' Shape grips are squares of side gw centred vertically; with a height of 20 and gw=8 they
        ' span from Top+6 to Top+14.
        If ((m_gripDisplay = GH_SliderGripDisplay.Shape) OrElse (m_gripDisplay = GH_SliderGripDisplay.ShapeAndText)) Then
          grip_t = Bounds.Top + 0.5 * Bounds.Height - (0.5 * gw)
          grip_b = grip_t + gw
        End If

        Return RectangleF.FromLTRB(Convert.ToSingle(grip_l), Convert.ToSingle(grip_t), Convert.ToSingle(grip_r), Convert.ToSingle(grip_b))
      End Get
    End Property

    ''' <summary>
    ''' Gets the bounding rectangle of the slider's rail.
    ''' </summary>
    Public ReadOnly Property Rail() As Rectangle
      Get
        ' The rail runs between the grip centres at the two ends of its travel. With the same
        ' numbers as in Grip (X=0, Width=200, padding 2, gw=40) it spans x=22 to x=178, and it has
        ' zero height at the ceiling of the vertical centre.
        Dim gw As Integer = Me.GripWidth
        Dim bw As Integer = Me.Bounds.Width

        Dim rail_l As Double = Me.Bounds.X + m_padding.Left + (0.5F * gw)
        Dim rail_r As Double = Me.Bounds.Right - (Me.Padding.Right + (0.5F * gw))
        Dim cy As Double = (Me.Bounds.Y + (0.5 * Me.Bounds.Height))
        Dim rail_t As Double = Math.Ceiling(cy)
        Dim rail_b As Double = rail_t ' +1 <--- This will create a much more complicated and blurry rendering.

        Return Rectangle.FromLTRB(Convert.ToInt32(rail_l), Convert.ToInt32(rail_t), Convert.ToInt32(rail_r), Convert.ToInt32(rail_b))
      End Get
    End Property

    ''' <summary>
    ''' Gets a list of the slider's tick positions (in screen coordinates).
    ''' </summary>
    Public ReadOnly Property Ticks() As List(Of Integer)
      Get
        ' Tick x positions are spread evenly over the rail, and both rail ends get a tick.
        Dim tickList As List(Of Integer) = New List(Of Integer)

        If (m_tickCount <= 0) Then
          Return tickList
        End If

        Dim railRect As Rectangle = Me.Rail
        ' A rail narrower than 3 pixels has no room for distinct ticks, so none are returned.
        If (railRect.Width < 3) Then
          Return tickList
        End If

        ' A single tick cannot be placed by the i/(n-1) formula below (it would divide by zero),
        ' so it goes at the rail centre.
        If (m_tickCount = 1) Then
          tickList.Add(railRect.Left + (railRect.Width \ 2))
          Return tickList
        End If

        ' With a rail from 22 to 178 (width 156) and 11 ticks, the positions are 22, 38, 53 and so
        ' on up to 178; Convert.ToInt32 rounds each one.
        For i As Integer = 0 To m_tickCount - 1
          Dim fraction As Double = CType(i, Double) / CType(m_tickCount - 1, Double)
          tickList.Add(Convert.ToInt32(railRect.Left + (fraction * railRect.Width)))
        Next

        Return tickList
      End Get
    End Property

#End Region

    Public Property Type() As GH_SliderAccuracy
      Get
        Return m_type
      End Get
      Set(ByVal value As GH_SliderAccuracy)
        m_type = value
        ClearDisplayCache()
      End Set
    End Property

    Public Property DecimalPlaces() As Integer
      Get
        Return m_digits
      End Get
      Set(ByVal value As Integer)
        ' Limited to 0..8, so 12 is stored as 8 and -3 as 0; this keeps Epsilon and the Float
        ' format cases within range.
        m_digits = Convert.ToByte(Math.Min(Math.Max(value, 0), 8))
        ClearDisplayCache()
      End Set
    End Property

    <Category("Values")>
    Public Property Minimum() As Decimal
      Get
        Return m_min
      End Get
      Set(ByVal value As Decimal)
        ' Changing a bound does not move m_val; it stays outside a narrowed domain until FixValue
        ' runs again.
        If (m_min = value) Then
          Exit Property
        End If

        m_min = value
        ClearDisplayCache()
      End Set
    End Property

    <Category("Values")>
    Public Property Maximum() As Decimal
      Get
        Return m_max
      End Get
      Set(ByVal value As Decimal)
        If (m_max = value) Then
          Exit Property
        End If

        m_max = value
        ClearDisplayCache()
      End Set
    End Property

    <Category("Values")>
    Public Property Value() As Decimal
      Get
        Return m_val
      End Get
      Set(ByVal value As Decimal)
        ' Only a real change after rounding and clamping fires the event; in the domain 0..1,
        ' setting 1.7 while the value is already 1 clamps back to 1 and raises nothing.
        If (value = m_val) Then
          Exit Property
        End If

        Dim prev As Decimal = m_val
        m_val = value
        FixValue()

        If prev <> m_val Then
          ClearDisplayCache()
          OnValueChanged(False)
        End If
      End Set
    End Property

    <Category("Values")>
    Public Property ValueF() As Single
      Get
        Return Convert.ToSingle(m_val)
      End Get
      Set(ByVal value As Single)
        ' NaN is ignored; any other Single is converted to Decimal, then rounded and clamped like
        ' the Decimal setter.
        If Single.IsNaN(value) Then Exit Property
        Dim prev As Decimal = m_val
        m_val = value
        FixValue()

        If prev <> m_val Then
          ClearDisplayCache()
          OnValueChanged(False)
        End If
      End Set
    End Property

    Public Property NormalizedValue() As Double
      Get
        ' A zero-width domain reports 0 instead of dividing by zero.
        If (m_max = m_min) Then Return 0
        Return CType(((m_val - m_min) / (m_max - m_min)), Double)
      End Get
      Set(ByVal value As Double)
        If Double.IsNaN(value) Then Exit Property
        Dim prev As Double = CType(m_val, Double)
        ' Maps 0..1 linearly onto the domain, so 0.5 on 10..20 gives 15 before rounding; values
        ' outside 0..1 are clamped by FixValue.
        m_val = CType((CType(m_min, Double) + (value * CType(m_max - m_min, Double))), Decimal)
        FixValue()

        If prev <> CType(m_val, Double) Then
          ClearDisplayCache()
          OnValueChanged(False)
        End If
      End Set
    End Property

    Public Property RaiseEvents() As Boolean
      Get
        Return m_raiseevents
      End Get
      Set(ByVal value As Boolean)
        m_raiseevents = value
      End Set
    End Property

    <Category("Values")>
    Public ReadOnly Property Epsilon() As Decimal
      Get
        ' The smallest step the accuracy mode can represent: 10^-digits for Float, 1 for Integer
        ' and 2 for Even and Odd, so keyboard steps and domain widening stay on valid values.
        Select Case (m_type)
          Case GH_SliderAccuracy.Float
            If (Me.DecimalPlaces <= 0) Then
              Return 1
            End If

            If (Me.DecimalPlaces = 1) Then
              Return CType(0.1, Decimal)
            End If

            ' Builds the text for 10^-n in the invariant culture; 3 decimal places give "0." &
            ' "00" & "1" = 0.001.
            Return Decimal.Parse("0." & New String("0"c, Me.DecimalPlaces - 1) & "1", System.Globalization.CultureInfo.InvariantCulture)

          Case GH_SliderAccuracy.Integer
            Return 1

          Case GH_SliderAccuracy.Even
            Return CType(2, Decimal)

          Case GH_SliderAccuracy.Odd
            Return CType(2, Decimal)

          Case Else
            Return 1
        End Select
      End Get
    End Property

    <Category("Layout")>
    Public ReadOnly Property GripText() As String
      Get
        ' Uses the user mask, so this is the text drawn on the grip and measured by GripWidth.
        Return FormatGripText(m_mask, m_type, m_digits, m_val)
      End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property GripTextPure() As String
      Get
        ' Uses a bare "{0}" mask so the text box shows only the number, without the decorations of
        ' the mask.
        Return FormatGripText("{0}", m_type, m_digits, CType(m_val, Double))
      End Get
    End Property


    Public Property SnapDistance() As Decimal
      Get
        Return Me._SnapDistance
      End Get
      Set(ByVal value As Decimal)
        Me._SnapDistance = value
      End Set
    End Property

    ''' <summary>
    ''' Sets the snap ranges.
    ''' </summary>
    Public Sub SetSnapRanges(ByVal ranges As IEnumerable(Of SliderSnapRange))
      ' Clearing first means passing Nothing removes every snap range.
      _snapRanges.Clear()
      If ranges Is Nothing Then Return

      Dim sorted = New List(Of SliderSnapRange)(ranges)
      ' Sorting puts mergeable neighbours next to each other, so one pass that compares each range
      ' only with the next one is enough.
      sorted.Sort()

      ' The Integer Count is used as a Boolean, so the loop runs while any ranges remain.
      Do While sorted.Count
        Dim range = sorted(0)
        sorted.RemoveAt(0)

        ' Keeps absorbing the following range for as long as CanMerge accepts it, so a chain of
        ' overlapping ranges becomes one entry.
        Do While sorted.Count AndAlso range.CanMerge(sorted(0))
          range = range.Merge(sorted(0))
          sorted.RemoveAt(0)
        Loop

        _snapRanges.Add(range)
      Loop
    End Sub

    ''' <summary>
    ''' Widens an empty domain by one Epsilon through the property setters, which also clears the
    ''' display cache. A negative bound is pushed further down; otherwise the maximum moves up, so
    ''' 0..0 with 2 decimal places becomes 0..0.01.
    ''' </summary>
    Private Sub EnsureValidDomain()
      If Me.Minimum = Me.Maximum Then
        If (Me.Minimum < 0) Then
          Me.Minimum -= Me.Epsilon
        Else
          Me.Maximum += Me.Epsilon
        End If
      End If
    End Sub

    ''' <summary>
    ''' Ensures that (m_min &lt; m_max) is True.
    ''' </summary>
    Public Sub FixDomain()
      ' Both bounds are rounded to the accuracy mode first, so the gap enforced below is measured
      ' between values the slider can actually hold.
      m_min = GH_SliderBase.ProcessNumber(m_min, Me.Type, Me.DecimalPlaces)
      m_max = GH_SliderBase.ProcessNumber(m_max, Me.Type, Me.DecimalPlaces)

      Select Case m_type
        Case GH_SliderAccuracy.Integer
          ' Integer domains are at least 1 wide, and Even and Odd domains at least 2, so they
          ' always hold two steps.
          m_max = Math.Max(m_max, m_min + 1)

        Case GH_SliderAccuracy.Even
          m_max = Math.Max(m_max, m_min + 2)

        Case GH_SliderAccuracy.Odd
          m_max = Math.Max(m_max, m_min + 2)

        Case GH_SliderAccuracy.Float
          ' For floats the maximum is raised to just above the minimum when it is lower: min 5,
          ' max 3 gives 5 + 0.000001*2 = 5.000002. If the bounds are equal the product is 0, so
          ' the next line adds one Epsilon instead.
          m_max = Math.Max(m_max, m_min + ((0.000001D) * Math.Abs(m_max - m_min)))
          If (m_max <= m_min) Then m_max = m_min + Me.Epsilon
      End Select
    End Sub

    ''' <summary>
    ''' Rounding runs before clamping, so the stored value always ends up inside [m_min, m_max] even
    ''' when rounding would push it past a bound.
    ''' </summary>
    Public Sub FixValue()
      m_val = ProcessNumber(m_val, Me.Type, Me.DecimalPlaces)
      m_val = Math.Max(m_val, m_min)
      m_val = Math.Min(m_val, m_max)
    End Sub
    ''' <summary>
    ''' Rounds a value to the accuracy mode; any unknown mode returns the input unchanged.
    ''' </summary>
    Public Shared Function ProcessNumber(ByVal val As Decimal, ByVal accuracy As GH_SliderAccuracy, ByVal digits As Integer) As Decimal
      Select Case accuracy

        Case GH_SliderAccuracy.Float
          ' Midpoints round away from zero, so with 2 digits 0.125 becomes 0.13 and -0.125 becomes
          ' -0.13.
          Return Math.Round(val, digits, MidpointRounding.AwayFromZero)

        Case GH_SliderAccuracy.Integer
          Return ToInt(val)

        Case GH_SliderAccuracy.Even
          Return ToEven(val)

        Case GH_SliderAccuracy.Odd
          Return ToOdd(val)

        Case Else
          Return val

      End Select
    End Function

    ''' <summary>
    ''' Values beyond the Int32 range are clamped first so the conversion cannot overflow; 2.5
    ''' rounds to 3 and -2.5 to -3.
    ''' </summary>
    Private Shared Function ToInt(val As Decimal) As Integer
      If val <= Int32.MinValue Then
        Return Int32.MinValue
      ElseIf val >= Int32.MaxValue Then
        Return Int32.MaxValue
      End If
      Return CType(Math.Round(val, MidpointRounding.AwayFromZero), Integer)
    End Function

    ''' <summary>
    ''' Clamps to the Int32 range, using MaxValue-1 because MaxValue is odd, then converts with VB
    ''' rounding. A last digit of 1, 3, 5, 7 or 9 steps down one: 3.4 becomes 3 and then 2, and -3
    ''' becomes -4.
    ''' </summary>
    Private Shared Function ToEven(val As Decimal) As Integer
      If val <= Int32.MinValue Then
        Return Int32.MinValue
      ElseIf val >= Int32.MaxValue Then
        Return Int32.MaxValue - 1
      End If
      ' CType to Int32 rounds midpoints to even, so 5.5 becomes 6 and stays 6.
      Dim i As Int32 = CType(val, Int32)
      Dim s As String = i.ToString
      If s.EndsWith("1") OrElse s.EndsWith("3") OrElse s.EndsWith("5") OrElse s.EndsWith("7") OrElse s.EndsWith("9") Then
        Return (i - 1)
      Else
        Return i
      End If
    End Function

    ''' <summary>
    ''' Mirrors ToEven, stepping even results up one: 4 becomes 5 and -4 becomes -3. The lower clamp
    ''' uses MinValue+1 because MinValue is even.
    ''' </summary>
    Private Shared Function ToOdd(val As Decimal) As Integer
      If val <= Int32.MinValue Then
        Return Int32.MinValue + 1
      ElseIf val >= Int32.MaxValue Then
        Return Int32.MaxValue
      End If
      Dim i As Int32 = CType(val, Int32)
      Dim s As String = i.ToString
      If s.EndsWith("0") OrElse s.EndsWith("2") OrElse s.EndsWith("4") OrElse s.EndsWith("6") OrElse s.EndsWith("8") Then
        Return (i + 1)
      Else
        Return i
      End If
    End Function

    ''' <summary>
    ''' Non-Float modes show whole numbers. Float shows exactly `decimals` fractional digits (for
    ''' example 2 gives "0.25") and then wraps the result in the mask. Formatting uses the current
    ''' culture, so the decimal separator follows the user's locale.
    ''' </summary>
    Private Shared Function FormatGripText(mask As String, typ As GH_SliderAccuracy, decimals As Integer, val As Double) As String
      Dim inner As String = Nothing
      If typ <> GH_SliderAccuracy.Float Then
        inner = String.Format("{0:0}", val)
      Else
        Select Case decimals
          Case 0 : inner = String.Format("{0:0}", val)
          Case 1 : inner = String.Format("{0:0.0}", val)
          Case 2 : inner = String.Format("{0:0.00}", val)
          Case 3 : inner = String.Format("{0:0.000}", val)
          Case 4 : inner = String.Format("{0:0.0000}", val)
          Case 5 : inner = String.Format("{0:0.00000}", val)
          Case 6 : inner = String.Format("{0:0.000000}", val)
          Case 7 : inner = String.Format("{0:0.0000000}", val)
          Case 8 : inner = String.Format("{0:0.00000000}", val)
          Case 9 : inner = String.Format("{0:0.000000000}", val)
          Case 10 : inner = String.Format("{0:0.0000000000}", val)
          Case 11 : inner = String.Format("{0:0.00000000000}", val)
          Case 12 : inner = String.Format("{0:0.000000000000}", val)
          Case 13 : inner = String.Format("{0:0.0000000000000}", val)
          Case 14 : inner = String.Format("{0:0.00000000000000}", val)
          Case 15 : inner = String.Format("{0:0.000000000000000}", val)
          Case 16 : inner = String.Format("{0:0.0000000000000000}", val)
          ' Counts above 16 keep at least one fractional digit and show up to 16 more only where
          ' they are non-zero.
          Case Else : inner = String.Format("{0:0.0###############}", val)
        End Select
      End If
      Return String.Format(mask, inner)
    End Function
    ''' <summary>
    ''' Only the grip width is cached, so invalidating display state just means marking it stale for
    ''' the next GripWidth call.
    ''' </summary>
    Private Sub ClearDisplayCache()
      m_gripWidth = -1
    End Sub

    ''' <summary>
    ''' Public so a host can raise a notification itself; the event carries the current m_val, not a
    ''' value passed by the caller.
    ''' </summary>
    Public Sub OnValueChanged(intermediate As Boolean)
      If m_raiseevents Then
        RaiseEvent ValueChanged(Me, New GH_SliderEventArgs(Me, m_val, intermediate))
      End If
    End Sub

#Region "Integration Methods"


    ''' <summary>
    ''' m_mouse_drag is 1 while a grip drag is active. m_mouse_down and m_predrag_value hold the
    ''' press point and the value at that moment, so every move is measured from the start of the
    ''' drag.
    ''' </summary>
    Private m_mouse_drag As Integer = 0
    Private m_mouse_down As PointF
    Private m_predrag_value As Decimal

    ''' <summary>
    ''' Any call first cancels a running drag; only a left press inside the grip starts a new one,
    ''' and the return value tells the host whether the event was consumed.
    ''' </summary>
    Public Function MouseDown(ByVal args As MouseEventArgs, ByVal pt As PointF) As Boolean
      m_mouse_drag = 0

      If (args.Button <> Windows.Forms.MouseButtons.Left) Then Return False
      If Not Me.Grip.Contains(pt) Then Return False

      m_mouse_drag = 1
      m_mouse_down = pt
      m_predrag_value = m_val
      Return True
    End Function

    Public Function MouseMove(ByVal args As MouseEventArgs, ByVal pt As PointF) As Boolean
      If args.Button <> Windows.Forms.MouseButtons.Left Then Return False
      If m_mouse_drag = 0 Then Return False

      ' The value is rebuilt from the pre-drag value and the total displacement rather than added
      ' step by step, so rounding in FixValue cannot build up during a drag.
      Dim dx As Decimal = CType(pt.X - m_mouse_down.X, Decimal)
      ' Holding Control scales the motion by 0.1 for fine adjustment.
      If (Control.ModifierKeys And Keys.Control) = Keys.Control Then dx *= 0.1D
      ' A drag of 39 px on a 156 px rail over the domain 0..1 adds 0.25, or 0.025 with Control
      ' held.
      Dim pc As Decimal = dx / New Decimal(Me.Rail.Width)
      pc *= (m_max - m_min)

      Dim prev_val As Decimal = m_val
      m_val = m_predrag_value + pc

      If _snapRanges.Count > 0 Then
        ' This constructor with every bit set is Decimal.MaxValue, so the first range within reach
        ' always becomes the nearest candidate.
        Dim closestSnap = New Decimal(-1, -1, -1, False, 0)
        Dim closestSnapValue = m_val

        For Each snap In _snapRanges
          Dim dist = snap.DistanceTo(m_val)
          ' Ranges farther than SnapDistance are ignored, and of the others the one with the
          ' smallest DistanceTo supplies the snapped value through SnapValue.
          If (dist > Me.SnapDistance) Then Continue For
          If (dist < closestSnap) Then
            closestSnap = dist
            closestSnapValue = snap.SnapValue(m_val)
          End If
        Next

        ' Strict comparison: a range exactly at SnapDistance passes the filter above but never
        ' replaces the value.
        If (closestSnap < Me.SnapDistance) Then
          m_val = closestSnapValue
        End If
      End If

      ' Snapping and dragging can both go past the domain or off the value grid, so the value is
      ' rounded and clamped here.
      FixValue()

      If prev_val = m_val Then Return False
      ' Intermediate is True because the drag is still in progress; MouseUp sends the final
      ' notification.
      OnValueChanged(True)
      Return True
    End Function

    ''' <summary>
    ''' Ends the drag and always raises a final non-intermediate event, even when the value did not
    ''' move, so listeners can commit the result once.
    ''' </summary>
    Public Function MouseUp(ByVal args As MouseEventArgs, ByVal pt As PointF) As Boolean
      If m_mouse_drag = 0 Then Return False
      If args.Button <> Windows.Forms.MouseButtons.Left Then Return False

      m_mouse_drag = 0
      m_mouse_down = PointF.Empty
      m_predrag_value = m_val
      OnValueChanged(False)
      Return True
    End Function

    ''' <summary>
    ''' Arrow keys step the value, and Home and End jump to the bounds; True is returned only when
    ''' the value changed.
    ''' </summary>
    Public Function KeyDown(ByVal args As KeyEventArgs) As Boolean
      Dim prev_val As Double = CType(m_val, Double)
      Select Case args.KeyCode

        Case Keys.Left, Keys.Up, Keys.Right, Keys.Down
          Dim delta As Decimal = Me.Epsilon
          If m_type = GH_SliderAccuracy.Float Then
            ' Float sliders step at least 1% of the range: with 2 digits, 0..1 steps 0.01 and
            ' 0..10 steps 0.1.
            delta = Math.Max(delta, ((0.01D) * (m_max - m_min)))
          End If

          ' The comparison is with equality, so Shift (x10) or Control (x0.1) takes effect only
          ' when it is the sole modifier held.
          If (Control.ModifierKeys = Keys.Shift) Then
            delta *= 10D
          End If
          If (Control.ModifierKeys = Keys.Control) Then
            delta *= 0.1D
          End If

          If args.KeyCode = Keys.Left OrElse args.KeyCode = Keys.Down Then
            m_val -= delta
          Else
            m_val += delta
          End If

        Case Keys.Home
          m_val = m_min

        Case Keys.End
          m_val = m_max

      End Select

      FixValue()
      If CType(m_val, Double) <> prev_val Then
        OnValueChanged(False)
        Return True
      End If

      Return False
    End Function

    ''' <summary>
    ''' Each overload fills in a default and passes on: limitToBoundary True, an identity Matrix,
    ''' then GripTextPure as the starting text, ending at the inherited five-argument method.
    ''' </summary>
    Public Overloads Sub ShowTextInputBox(owner As Control)
      Me.ShowTextInputBox(owner, True)
    End Sub
    Public Overloads Sub ShowTextInputBox(owner As Control, limitToBoundary As Boolean)
      Me.ShowTextInputBox(owner, limitToBoundary, New Matrix())
    End Sub
    Public Overloads Sub ShowTextInputBox(owner As Control, limitToBoundary As Boolean, transform As Matrix)
      Me.ShowTextInputBox(owner, limitToBoundary, transform, GripTextPure)
    End Sub
    Public Overloads Sub ShowTextInputBox(owner As Control, limitToBoundary As Boolean, transform As Matrix, content As String)
      Me.ShowTextInputBox(owner, content, True, limitToBoundary, transform)
    End Sub

    ''' <summary>
    ''' Gets or sets the delegate that is responsible for processing the
    ''' text input entry. This delegate will be called whenever the user
    ''' is attempting to set a new value through the rudimentary text
    ''' entry interface. You can use this to fully control how values should
    ''' be parsed.
    ''' </summary>
    Public Property TextInputHandlerDelegate() As TextInputHandler
      Get
        Return _TextInputHandlerDelegate
      End Get
      Set(ByVal value As TextInputHandler)
        _TextInputHandlerDelegate = value
      End Set
    End Property
    Private _TextInputHandlerDelegate As Grasshopper.GUI.Base.GH_SliderBase.TextInputHandler

    ''' <summary>
    ''' A handler delegate, if set, gets the raw text and takes over all parsing. Otherwise blank
    ''' text is ignored and anything else is parsed as a Double.
    ''' </summary>
    Protected Overrides Sub HandleTextInputAccepted(text As String)
      If TextInputHandlerDelegate IsNot Nothing Then
        TextInputHandlerDelegate.Invoke(Me, text)
      Else
        If String.IsNullOrWhiteSpace(text) Then Return

        Try
          Dim d As Double
          ' The parsed number is clamped to the bounds here and then goes through the Value
          ' setter, which rounds it and raises ValueChanged only on a real change.
          If GH_Convert.ToDouble(text, d, GH_Conversion.Secondary) Then
            Dim convertedDecimal As Decimal = CType(d, Decimal)
            ' Any exception inside this Try, including one from a ValueChanged handler, is
            ' discarded, so failed input leaves the slider as it was.
            convertedDecimal = Math.Min(convertedDecimal, Me.Maximum)
            convertedDecimal = Math.Max(convertedDecimal, Me.Minimum)
            Me.Value = convertedDecimal
          End If
        Catch ex As Exception
        End Try
      End If
    End Sub

#End Region

    ''' <summary>
    ''' DrawSliderChannel hooks receive the slider and the Graphics after a render pass so they can
    ''' draw over it; TextInputHandler replaces the default text parsing.
    ''' </summary>
    Public Delegate Sub DrawSliderChannel(slider As GH_SliderBase, G As Graphics)
    Public Delegate Sub TextInputHandler(slider As GH_SliderBase, text As String)

    Private m_draw_delegate_back As DrawSliderChannel
    Private m_draw_delegate_tick As DrawSliderChannel
    Private m_draw_delegate_rail As DrawSliderChannel
    Private m_draw_delegate_grip As DrawSliderChannel
    Private m_draw_delegate_edge As DrawSliderChannel

    <Browsable(False)>
    Public Property RenderDelegate_Background() As DrawSliderChannel
      Get
        Return m_draw_delegate_back
      End Get
      Set(ByVal value As DrawSliderChannel)
        m_draw_delegate_back = value
      End Set
    End Property

    <Browsable(False)>
    Public Property RenderDelegate_Ticks() As DrawSliderChannel
      Get
        Return m_draw_delegate_tick
      End Get
      Set(ByVal value As DrawSliderChannel)
        m_draw_delegate_tick = value
      End Set
    End Property

    <Browsable(False)>
    Public Property RenderDelegate_Rail() As DrawSliderChannel
      Get
        Return m_draw_delegate_rail
      End Get
      Set(ByVal value As DrawSliderChannel)
        m_draw_delegate_rail = value
      End Set
    End Property

    <Browsable(False)>
    Public Property RenderDelegate_Grip() As DrawSliderChannel
      Get
        Return m_draw_delegate_grip
      End Get
      Set(ByVal value As DrawSliderChannel)
        m_draw_delegate_grip = value
      End Set
    End Property

    <Browsable(False)>
    Public Property RenderDelegate_Border() As DrawSliderChannel
      Get
        Return m_draw_delegate_edge
      End Get
      Set(ByVal value As DrawSliderChannel)
        m_draw_delegate_edge = value
      End Set
    End Property


    ''' <summary>
    ''' Layers are painted back to front, and each delegate runs right after its matching pass so it
    ''' can draw over it. Shadows have no hook.
    ''' </summary>
    Public Sub Render(ByVal G As Graphics)
      Try
        EnsureValidDomain()
        RenderBackGround(G)
        If m_draw_delegate_back IsNot Nothing Then m_draw_delegate_back(Me, G)
        RenderShadow(G)
        RenderTicks(G)
        If m_draw_delegate_tick IsNot Nothing Then m_draw_delegate_tick(Me, G)
        RenderRail(G)
        If m_draw_delegate_rail IsNot Nothing Then m_draw_delegate_rail(Me, G)
        RenderGrip(G)
        If m_draw_delegate_grip IsNot Nothing Then m_draw_delegate_grip(Me, G)
        RenderBorder(G)
        If m_draw_delegate_edge IsNot Nothing Then m_draw_delegate_edge(Me, G)
      Catch ex As Exception
        ' Any exception from a pass or a delegate floods the whole surface with hot pink instead
        ' of propagating out of painting.
        G.Clear(Color.HotPink)
      End Try
    End Sub

    Private Sub RenderBackGround(ByVal G As Graphics)
      If Not Me.m_drawBackground Then Exit Sub

      Dim brush As New SolidBrush(m_colorBack)
      Dim boundsRect As Rectangle = Me.Bounds
      ' Shrinking by one pixel keeps the fill within the outline that RenderBorder draws, since
      ' DrawRectangle covers one pixel beyond Width and Height.
      boundsRect.Width -= 1
      boundsRect.Height -= 1
      G.FillRectangle(brush, boundsRect)
      brush.Dispose()
    End Sub
    Private Sub RenderShadow(ByVal G As Graphics)
      If Not m_drawShadows Then Exit Sub

      Dim l As Integer = Bounds.Left
      Dim r As Integer = Bounds.Right
      Dim t As Integer = Bounds.Top
      Dim b As Integer = Bounds.Bottom

      ' Each side with a positive width gets a band drawn by GH_GraphicsUtil along that edge of
      ' Bounds, using the shadow colour.
      If m_shadows.Left > 0 Then GH_GraphicsUtil.ShadowVertical(G, l, t, b, m_shadows.Left, True, m_colorShadows)
      If m_shadows.Right > 0 Then GH_GraphicsUtil.ShadowVertical(G, r, t, b, m_shadows.Right, False, m_colorShadows)
      If m_shadows.Top > 0 Then GH_GraphicsUtil.ShadowHorizontal(G, l, r, t, m_shadows.Top, True, m_colorShadows)
      If m_shadows.Bottom > 0 Then GH_GraphicsUtil.ShadowHorizontal(G, l, r, b, m_shadows.Bottom, False, m_colorShadows)
    End Sub
    Private Sub RenderRail(ByVal G As Graphics)
      Select Case m_railDisplay
        Case GH_SliderRailDisplay.Simple
          Me.RenderSingleRail(G)
        Case GH_SliderRailDisplay.Etched
          Me.RenderEtchedRail(G)
        Case GH_SliderRailDisplay.Filled
          Me.RenderFilledRail(G)
        Case GH_SliderRailDisplay.None
        Case Else
      End Select
    End Sub
    Private Sub RenderSingleRail(ByVal G As Graphics)
      Dim railRect As RectangleF = Me.Rail
      ' A zero-width rail, for example from a grip as wide as the bounds, draws nothing.
      If railRect.Width = 0 Then Exit Sub

      Dim dk As Pen = New Pen(RailDarkColour)
      dk.StartCap = LineCap.Round
      dk.EndCap = LineCap.Round
      G.DrawLine(dk, railRect.X, railRect.Y - 0, railRect.Right, railRect.Y - 0)
      dk.Dispose()

      ' Snap ranges are drawn as 3 px round-capped strokes over the thin rail line, and the
      ' high-quality smoothing set here is left on the Graphics.
      If _snapRanges.Count > 0 Then
        ' draw racks
        G.SmoothingMode = SmoothingMode.HighQuality

        Dim clr As Color = RailDarkColour
        dk = New Pen(clr, 3)
        dk.StartCap = LineCap.Round
        dk.EndCap = LineCap.Round

        Dim railLine = New Rhino.Geometry.Line(Rail.Left, Rail.Top, 0, Rail.Right, Rail.Top, 0)
        For Each range In _snapRanges
          Dim min = CType(range.Min, Double)
          Dim max = CType(range.Max, Double)

          ' Each range end is first normalised to 0..1 across the domain, then mapped to an x
          ' position on the rail line through Line.PointAt.
          min = (min - CType(m_min, Double)) / CType(m_max - m_min, Double)
          max = (max - CType(m_min, Double)) / CType(m_max - m_min, Double)

          min = railLine.PointAt(min).X
          max = railLine.PointAt(max).X

          ' A one-point range maps to zero length; it is stretched by 0.1 px so its round caps
          ' still draw a visible dot.
          max = Math.Max(max, min + 0.1)

          G.DrawLine(dk, CSng(min), Rail.Y, CSng(max), Rail.Y)
        Next

        dk.Dispose()
      End If
    End Sub
    Private Sub RenderEtchedRail(ByVal G As Graphics)
      Dim railRect As RectangleF = Me.Rail
      If railRect.Width = 0 Then Exit Sub

      Dim dk As Pen = New Pen(RailDarkColour)
      Dim br As Pen = New Pen(RailBrightColour)
      ' A dark line one pixel above a bright one gives the rail an engraved look.
      G.DrawLine(dk, railRect.X, railRect.Y - 1, railRect.Right, railRect.Y - 1)
      G.DrawLine(br, railRect.X, railRect.Y - 0, railRect.Right, railRect.Y - 0)
      dk.Dispose()
      br.Dispose()
    End Sub
    Private Sub RenderFilledRail(ByVal G As Graphics)
      Dim gripRect As RectangleF = Me.Grip
      Dim railRect As RectangleF = Me.Rail
      If railRect.Width = 0 Then Exit Sub

      Dim dk As Pen = New Pen(RailDarkColour)
      Dim br As Pen = New Pen(RailBrightColour)
      Dim ac As Pen = New Pen(RailFullColour, 3)
      Dim ic As Pen = New Pen(RailEmptyColour, 3)
      ' The part of the rail left of the grip centre uses the full colour and the rest uses the
      ' empty colour, both 3 px thick.
      G.DrawLine(ac, railRect.X + 1, railRect.Y, ((gripRect.X + (0.5F * gripRect.Width))), railRect.Y)
      G.DrawLine(ic, ((gripRect.X + (0.5F * gripRect.Width))), railRect.Y, railRect.Right, railRect.Y)

      ' Frames the 3 px fill in a 4 px tall box: a dark stroke down the left edge and along the
      ' top, and a bright stroke along the bottom and up the right edge.
      Dim ps(2) As PointF
      ps(0) = New PointF(railRect.X, railRect.Y + 2)
      ps(1) = New PointF(railRect.X, railRect.Y - 2)
      ps(2) = New PointF(railRect.Right, railRect.Y - 2)
      G.DrawLines(dk, ps)
      ps(1) = New PointF(railRect.Right, railRect.Y + 2)
      G.DrawLines(br, ps)

      dk.Dispose()
      br.Dispose()
      ac.Dispose()
      ic.Dispose()
    End Sub
    Private Sub RenderTicks(ByVal G As Graphics)
      ' A tick count of 0 exits before the display mode is checked.
      If m_tickCount <= 0 Then Exit Sub

      Select Case (m_tickDisplay)
        Case GH_SliderTickDisplay.None : Return
        Case GH_SliderTickDisplay.Simple : Me.RenderSingleTicks(G)
        Case GH_SliderTickDisplay.Etched : Me.RenderEtchedTicks(G)
        Case Else : Return
      End Select

    End Sub
    Private Sub RenderSingleTicks(ByVal G As Graphics)
      Dim tickList As List(Of Integer) = Me.Ticks
      If tickList Is Nothing Then Exit Sub
      If tickList.Count = 0 Then Exit Sub

      G.SmoothingMode = SmoothingMode.None
      ' Ticks rise from the vertical centre of the bounds, which matches the rail line from Rail
      ' apart from rounding.
      Dim ty As Integer = CType(Bounds.Top + (0.5 * Bounds.Height), Integer)

      Dim dk As Pen = New Pen(RailDarkColour)
      dk.StartCap = LineCap.Round
      dk.EndCap = LineCap.Round


      Select Case TickFrequency
        Case 0 ' Draw all ticks short
          For i As Integer = 0 To tickList.Count - 1
            G.DrawLine(dk, tickList(i), ty - 3, tickList(i), ty)
          Next
        Case 1 ' Draw all ticks long
          For i As Integer = 0 To tickList.Count - 1
            G.DrawLine(dk, tickList(i), ty - 5, tickList(i), ty)
          Next
        Case Else ' Longer every TickFrequency
          For i As Integer = 0 To tickList.Count - 1
            ' Indices that are multiples of the frequency are drawn 5 px long and the others 3 px,
            ' so with frequency 5 ticks 0, 5 and 10 are long.
            If i Mod TickFrequency = 0 Then 'Draw longer
              G.DrawLine(dk, tickList(i), ty - 5, tickList(i), ty)
            Else
              G.DrawLine(dk, tickList(i), ty - 3, tickList(i), ty)
            End If
          Next
      End Select

      dk.Dispose()
    End Sub
    Private Sub RenderEtchedTicks(ByVal G As Graphics)
      Dim tickList As List(Of Integer) = Me.Ticks
      If tickList Is Nothing Then Exit Sub
      If tickList.Count = 0 Then Exit Sub

      G.SmoothingMode = SmoothingMode.None
      Dim ty As Integer = CType(Bounds.Top + (0.5 * Bounds.Height), Integer)

      Dim dk As Pen = New Pen(RailDarkColour)
      Dim br As Pen = New Pen(RailBrightColour)

      For i As Integer = 0 To tickList.Count - 1
        ' Each etched tick is an 8 px dark line centred on the rail, with a bright line one pixel
        ' to its right.
        G.DrawLine(dk, tickList(i), ty - 4, tickList(i), ty + 4)
        G.DrawLine(br, tickList(i) + 1, ty - 4, tickList(i) + 1, ty + 4)
      Next

      dk.Dispose()
      br.Dispose()
    End Sub
    Private Sub RenderGrip(ByVal G As Graphics)
      Select Case m_gripDisplay
        Case GH_SliderGripDisplay.Numeric
          Me.RenderNumericGrip(G)
        Case GH_SliderGripDisplay.Shape
          Me.RenderShapeGrip(G)
        Case GH_SliderGripDisplay.ShapeAndText
          Me.RenderShapeGrip(G)
          ' ShapeAndText draws the shape first and then places the value text beside it, not on
          ' it.
          Me.RenderValueText(G)
        Case GH_SliderGripDisplay.None
        Case Else
      End Select
    End Sub
    Private Sub RenderNumericGrip(ByVal G As Graphics)
      ' Element 0 of the transform is its horizontal scale; at exactly 1 the text and edges are
      ' drawn crisp and pixel-aligned, otherwise they are smoothed.
      If G.Transform.Elements(0) = 1.0F Then
        ' No scaling.
        G.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
        G.SmoothingMode = SmoothingMode.None
      Else
        G.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
        G.SmoothingMode = SmoothingMode.HighQuality
      End If

      Dim gripRect As Rectangle = GH_Convert.ToRectangle(Me.Grip)
      ' A zero-width grip is skipped before any brush is created.
      If gripRect.Width = 0 Then Exit Sub

      ' Shrunk by one pixel so the outline drawn below lands on the grip's last row and column
      ' instead of past them.
      gripRect.Width -= 1
      gripRect.Height -= 1

      Dim lgb As LinearGradientBrush = New LinearGradientBrush(gripRect, m_colorGripTop, m_colorGripBottom, LinearGradientMode.Vertical)
      lgb.WrapMode = WrapMode.TileFlipXY
      G.FillRectangle(lgb, gripRect)
      lgb.Dispose()

      Dim txt As SolidBrush = New SolidBrush(m_colorGripText)
      G.DrawString(GripText, Me.Font, txt, gripRect, GH_TextRenderingConstants.CenterCenter)
      txt.Dispose()

      Dim gripw As Rectangle = GH_Convert.ToRectangle(CType(gripRect, RectangleF))
      Dim edge As Pen = New Pen(m_colorGripEdge)
      G.DrawRectangle(edge, gripw)
      edge.Dispose()

      ' An inner outline, inset one pixel, goes from transparent at the top to alpha-40 black at
      ' the bottom to shade the grip's lower edge.
      Dim overlay As LinearGradientBrush = New LinearGradientBrush(gripw, Color.FromArgb(0, 0, 0, 0), Color.FromArgb(40, 0, 0, 0), LinearGradientMode.Vertical)
      overlay.WrapMode = WrapMode.TileFlipXY
      edge = New Pen(overlay)
      gripw.Inflate(-1, -1)
      G.DrawRectangle(edge, gripw)
      edge.Dispose()
      overlay.Dispose()
    End Sub
    Private Sub RenderShapeGrip(ByVal G As Graphics)
      G.SmoothingMode = SmoothingMode.HighQuality

      Dim rec0 As RectangleF = Grip
      ' Float sliders get a round grip and the three whole-number modes get a diamond.
      Select Case m_type
        Case GH_SliderAccuracy.Even
          RenderIntegerShapeGrip(G, rec0)
        Case GH_SliderAccuracy.Odd
          RenderIntegerShapeGrip(G, rec0)
        Case GH_SliderAccuracy.Integer
          RenderIntegerShapeGrip(G, rec0)
        Case GH_SliderAccuracy.Float
          RenderFloatingShapeGrip(G, rec0)
        Case Else
      End Select
    End Sub
    Private Sub RenderValueText(ByVal G As Graphics)
      If G.Transform.Elements(0) = 1.0F Then
        G.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      Else
        G.TextRenderingHint = GH_TextRenderingConstants.GH_SmoothText
      End If

      Dim gripRect As RectangleF = Grip
      Dim text As RectangleF
      Dim fmt As StringFormat = GH_TextRenderingConstants.CenterCenter
      ' The text goes on whichever side of the grip has more room: to the right and left-aligned
      ' when the grip is nearer the left edge, otherwise to the left and right-aligned.
      If (gripRect.Left - Bounds.Left) < (Bounds.Right - gripRect.Right) Then
        text = RectangleF.FromLTRB(gripRect.Right + 2, Bounds.Top, Bounds.Right, Bounds.Bottom)
        fmt = GH_TextRenderingConstants.NearCenter
      Else
        text = RectangleF.FromLTRB(Bounds.Left, Bounds.Top, gripRect.Left - 2, Bounds.Bottom)
        fmt = GH_TextRenderingConstants.FarCenter
      End If

      Dim b As SolidBrush = New SolidBrush(m_colorGripText)
      G.DrawString(GripText, Font, b, text, fmt)
      b.Dispose()
    End Sub

    Private Sub RenderFloatingShapeGrip(ByVal G As Graphics, ByVal rec0 As RectangleF)
      Dim rec1 As RectangleF = rec0
      ' Drawing the inner shape 2 px smaller over the edge-coloured outer shape leaves a 2 px ring
      ' as the grip outline.
      rec1.Inflate(-2, -2)

      Dim bl As SolidBrush = New SolidBrush(m_colorGripEdge)
      Dim br As SolidBrush = New SolidBrush(m_colorGripTop)
      G.FillEllipse(bl, rec0)
      G.FillEllipse(br, rec1)
      bl.Dispose()
      br.Dispose()
    End Sub
    Private Sub RenderIntegerShapeGrip(ByVal G As Graphics, ByVal rec0 As RectangleF)
      Dim rec1 As RectangleF = rec0
      rec1.Inflate(-2, -2)

      Dim bl As SolidBrush = New SolidBrush(m_colorGripEdge)
      Dim br As SolidBrush = New SolidBrush(m_colorGripTop)
      ' Each diamond joins the midpoints of the four sides of its rectangle, the outer one in the
      ' edge colour and the inner one in the top colour.
      G.FillPolygon(bl, New PointF() {New PointF(rec0.Left, rec0.Top + (0.5F * rec0.Height)), New PointF(rec0.Left + (0.5F * rec0.Width), rec0.Top), New PointF(rec0.Right, rec0.Top + (0.5F * rec0.Height)), New PointF(rec0.Left + (0.5F * rec0.Width), rec0.Bottom)})
      G.FillPolygon(br, New PointF() {New PointF(rec1.Left, rec1.Top + (0.5F * rec1.Height)), New PointF(rec1.Left + (0.5F * rec1.Width), rec1.Top), New PointF(rec1.Right, rec1.Top + (0.5F * rec1.Height)), New PointF(rec1.Left + (0.5F * rec1.Width), rec1.Bottom)})
      bl.Dispose()
      br.Dispose()
    End Sub
    Private Sub RenderBorder(ByVal G As Graphics)
      If Not m_drawBorder Then Exit Sub

      ' At unit horizontal scale the border is drawn without anti-aliasing so it stays one pixel
      ' sharp.
      If G.Transform.Elements(0) = 1.0F Then
        G.SmoothingMode = SmoothingMode.None
      Else
        G.SmoothingMode = SmoothingMode.HighQuality
      End If

      Dim edge As New Pen(m_colorEdge)
      Dim boundsRect As Rectangle = Me.Bounds
      boundsRect.Width -= 1
      boundsRect.Height -= 1
      G.DrawRectangle(edge, boundsRect)
      edge.Dispose()
    End Sub

  End Class
End Namespace
