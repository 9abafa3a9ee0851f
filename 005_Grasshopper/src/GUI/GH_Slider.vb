Imports System.ComponentModel
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Slider control. It draws and drives an internal GH_SliderBase and offers the property names
  ''' of both the current and the earlier slider.
  ''' </summary>
  <DefaultEvent("ValueChanged")> Public Class GH_Slider
    Inherits GH_TextInputBaseControl

    ''' <summary>
    ''' Drawing, hit testing and value logic live here; this control forwards properties, mouse and
    ''' keys to it and repaints.
    ''' </summary>
    Private ReadOnly m_slider As New GH_SliderBase
    ''' <summary>
    ''' Returned by NumericFormat; the slider itself only receives the type and decimal places
    ''' derived from it.
    ''' </summary>
    Private m_numericFormat As String = "0.00"

    Public Event ValueChanged(ByVal sender As Object, ByVal e As GH_SliderEventArgs)

    Public Sub New()
      ' Starts the internal slider with this control's font and client area; OnLayout and
      ' OnFontChanged keep both in step afterwards.
      m_slider.Font = Font
      m_slider.Bounds = ClientRectangle
      ' Value changes made inside the slider, whether by mouse, keys or text input, reach
      ' listeners through InternalSliderValueChanged.
      AddHandler m_slider.ValueChanged, AddressOf InternalSliderValueChanged
    End Sub

    ''' <summary>
    ''' Gets the internal slider this control draws.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property InternalSlider As GH_SliderBase
      Get
        Return m_slider
      End Get
    End Property

    ''' <summary>
    ''' Each appearance property below stores its value on the internal slider and invalidates so
    ''' the next paint shows it; this control keeps no copy.
    ''' </summary>
    Public Property ControlBackColour As Color
      Get
        Return m_slider.ControlBackColour
      End Get
      Set(ByVal value As Color)
        m_slider.ControlBackColour = value
        Invalidate()
      End Set
    End Property
    Public Property ControlEdgeColour As Color
      Get
        Return m_slider.ControlEdgeColour
      End Get
      Set(ByVal value As Color)
        m_slider.ControlEdgeColour = value
        Invalidate()
      End Set
    End Property
    Public Property ControlShadowColour As Color
      Get
        Return m_slider.ControlShadowColour
      End Get
      Set(ByVal value As Color)
        m_slider.ControlShadowColour = value
        Invalidate()
      End Set
    End Property
    Public Property GripTopColour As Color
      Get
        Return m_slider.GripTopColour
      End Get
      Set(ByVal value As Color)
        m_slider.GripTopColour = value
        Invalidate()
      End Set
    End Property
    Public Property GripBottomColour As Color
      Get
        Return m_slider.GripBottomColour
      End Get
      Set(ByVal value As Color)
        m_slider.GripBottomColour = value
        Invalidate()
      End Set
    End Property
    Public Property GripEdgeColour As Color
      Get
        Return m_slider.GripEdgeColour
      End Get
      Set(ByVal value As Color)
        m_slider.GripEdgeColour = value
        Invalidate()
      End Set
    End Property
    Public Property TextColour As Color
      Get
        Return m_slider.TextColour
      End Get
      Set(ByVal value As Color)
        m_slider.TextColour = value
        Invalidate()
      End Set
    End Property
    Public Property RailFullColour As Color
      Get
        Return m_slider.RailFullColour
      End Get
      Set(ByVal value As Color)
        m_slider.RailFullColour = value
        Invalidate()
      End Set
    End Property
    Public Property RailEmptyColour As Color
      Get
        Return m_slider.RailEmptyColour
      End Get
      Set(ByVal value As Color)
        m_slider.RailEmptyColour = value
        Invalidate()
      End Set
    End Property
    Public Property RailDarkColour As Color
      Get
        Return m_slider.RailDarkColour
      End Get
      Set(ByVal value As Color)
        m_slider.RailDarkColour = value
        Invalidate()
      End Set
    End Property
    Public Property RailBrightColour As Color
      Get
        Return m_slider.RailBrightColour
      End Get
      Set(ByVal value As Color)
        m_slider.RailBrightColour = value
        Invalidate()
      End Set
    End Property
    Public Property FormatMask As String
      Get
        Return m_slider.FormatMask
      End Get
      Set(ByVal value As String)
        m_slider.FormatMask = value
        Invalidate()
      End Set
    End Property
    Public Property RailDisplay As GH_SliderRailDisplay
      Get
        Return m_slider.RailDisplay
      End Get
      Set(ByVal value As GH_SliderRailDisplay)
        m_slider.RailDisplay = value
        Invalidate()
      End Set
    End Property
    Public Property GripDisplay As GH_SliderGripDisplay
      Get
        Return m_slider.GripDisplay
      End Get
      Set(ByVal value As GH_SliderGripDisplay)
        m_slider.GripDisplay = value
        Invalidate()
      End Set
    End Property
    Public Property TickDisplay As GH_SliderTickDisplay
      Get
        Return m_slider.TickDisplay
      End Get
      Set(ByVal value As GH_SliderTickDisplay)
        m_slider.TickDisplay = value
        Invalidate()
      End Set
    End Property
    Public Property DrawControlBackground As Boolean
      Get
        Return m_slider.DrawControlBackground
      End Get
      Set(ByVal value As Boolean)
        m_slider.DrawControlBackground = value
        Invalidate()
      End Set
    End Property
    Public Property DrawControlBorder As Boolean
      Get
        Return m_slider.DrawControlBorder
      End Get
      Set(ByVal value As Boolean)
        m_slider.DrawControlBorder = value
        Invalidate()
      End Set
    End Property
    Public Property DrawControlShadows As Boolean
      Get
        Return m_slider.DrawControlShadows
      End Get
      Set(ByVal value As Boolean)
        m_slider.DrawControlShadows = value
        Invalidate()
      End Set
    End Property
    Public Property TickCount As Integer
      Get
        Return m_slider.TickCount
      End Get
      Set(ByVal value As Integer)
        m_slider.TickCount = value
        Invalidate()
      End Set
    End Property
    Public Property TickFrequency As Integer
      Get
        Return m_slider.TickFrequency
      End Get
      Set(ByVal value As Integer)
        m_slider.TickFrequency = value
        Invalidate()
      End Set
    End Property
    Public Property ShadowSize As Padding
      Get
        Return m_slider.ShadowSize
      End Get
      Set(ByVal value As Padding)
        m_slider.ShadowSize = value
        Invalidate()
      End Set
    End Property
    ''' <summary>
    ''' Type and DecimalPlaces set the accuracy of the slider; NumericFormat sets both at once.
    ''' </summary>
    Public Property Type As GH_SliderAccuracy
      Get
        Return m_slider.Type
      End Get
      Set(ByVal value As GH_SliderAccuracy)
        m_slider.Type = value
        Invalidate()
      End Set
    End Property
    Public Property DecimalPlaces As Integer
      Get
        Return m_slider.DecimalPlaces
      End Get
      Set(ByVal value As Integer)
        m_slider.DecimalPlaces = value
        Invalidate()
      End Set
    End Property
    ''' <summary>
    ''' Minimum, Maximum and Value pass straight through; this control does no range checking of its
    ''' own.
    ''' </summary>
    Public Property Minimum As Decimal
      Get
        Return m_slider.Minimum
      End Get
      Set(ByVal value As Decimal)
        m_slider.Minimum = value
        Invalidate()
      End Set
    End Property
    Public Property Maximum As Decimal
      Get
        Return m_slider.Maximum
      End Get
      Set(ByVal value As Decimal)
        m_slider.Maximum = value
        Invalidate()
      End Set
    End Property
    Public Property Value As Decimal
      Get
        Return m_slider.Value
      End Get
      Set(ByVal value As Decimal)
        m_slider.Value = value
        Invalidate()
      End Set
    End Property
    ''' <summary>
    ''' A Single view of the same value held by the internal slider.
    ''' </summary>
    Public Property ValueF As Single
      Get
        Return m_slider.ValueF
      End Get
      Set(ByVal value As Single)
        m_slider.ValueF = value
        Invalidate()
      End Set
    End Property

#Region "Earlier property names"
    ''' <summary>
    ''' Min and Max convert between Double and Decimal; a Double beyond the Decimal range makes
    ''' Convert.ToDecimal throw OverflowException.
    ''' </summary>
    Public Property Min As Double
      Get
        Return Convert.ToDouble(Minimum)
      End Get
      Set(ByVal value As Double)
        Minimum = Convert.ToDecimal(value)
      End Set
    End Property
    Public Property Max As Double
      Get
        Return Convert.ToDouble(Maximum)
      End Get
      Set(ByVal value As Double)
        Maximum = Convert.ToDecimal(value)
      End Set
    End Property
    ''' <summary>
    ''' A number format such as "##0" or "0.000": the digits after the point give the decimal
    ''' places, and a format without a point makes an integer slider.
    ''' </summary>
    Public Property NumericFormat As String
      Get
        Return m_numericFormat
      End Get
      Set(ByVal value As String)
        ' For example, "0.000" has its dot at index 1 and length 5, so 5 - 1 - 1 = 3 decimal
        ' places. "##0" has no dot and gives an integer slider with 0 places. Every character
        ' after the dot counts, so "0.0#" gives 2.
        m_numericFormat = value
        Dim dot As Integer = value.IndexOf("."c)
        If dot < 0 Then
          Type = GH_SliderAccuracy.Integer
          DecimalPlaces = 0
        Else
          Type = GH_SliderAccuracy.Float
          DecimalPlaces = value.Length - dot - 1
        End If
      End Set
    End Property
    Public Property DisplayFormat As String
      Get
        ' The earlier name for FormatMask.
        Return FormatMask
      End Get
      Set(ByVal value As String)
        FormatMask = value
      End Set
    End Property
    Public Property GripBackColor As Color
      Get
        Return GripTopColour
      End Get
      Set(ByVal value As Color)
        ' The earlier single grip colour sets both gradient ends, and reading it returns the top
        ' one.
        GripTopColour = value
        GripBottomColour = value
      End Set
    End Property
    Public Property GripForeColor As Color
      Get
        Return GripEdgeColour
      End Get
      Set(ByVal value As Color)
        ' The earlier fore colour sets both the grip edge and the text, and reading it returns the
        ' edge colour.
        GripEdgeColour = value
        TextColour = value
      End Set
    End Property
    Public Property DrawRail As Boolean
      Get
        ' Any rail style but None reads as True. Writing True always picks Simple, so writing back
        ' a True that was read can replace another rail style.
        Return RailDisplay <> GH_SliderRailDisplay.None
      End Get
      Set(ByVal value As Boolean)
        RailDisplay = If(value, GH_SliderRailDisplay.Simple, GH_SliderRailDisplay.None)
      End Set
    End Property
    Public Property TextInputMode As GH_SliderInputMode
      Get
        ' Combines the two base-class flags into one value; with both on, it gives OnKeyDown Or
        ' OnDoubleClick, which equals All.
        Return If(ShowTextInputOnKeyDown, GH_SliderInputMode.OnKeyDown, GH_SliderInputMode.None) Or If(ShowTextInputOnDoubleClick, GH_SliderInputMode.OnDoubleClick, GH_SliderInputMode.None)
      End Get
      Set(ByVal value As GH_SliderInputMode)
        ' Each flag is tested on its own, so All turns both inputs on and None turns both off.
        ShowTextInputOnKeyDown = (value And GH_SliderInputMode.OnKeyDown) = GH_SliderInputMode.OnKeyDown
        ShowTextInputOnDoubleClick = (value And GH_SliderInputMode.OnDoubleClick) = GH_SliderInputMode.OnDoubleClick
      End Set
    End Property
    ''' <summary>
    ''' Raises ValueChanged for the current value, as a final (not intermediate) change.
    ''' </summary>
    Public Sub OnValueChanged()
      ' The internal slider reports the change, and InternalSliderValueChanged passes it on as
      ' this control's ValueChanged.
      m_slider.OnValueChanged(False)
    End Sub
#End Region

    Private Sub InternalSliderValueChanged(ByVal sender As Object, ByVal e As GH_SliderEventArgs)
      ' Refresh paints at once, before listeners run, so the grip already shows the new value
      ' while handlers work.
      Refresh()
      RaiseEvent ValueChanged(Me, e)
    End Sub

    Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
      ' All drawing happens in the background pass: clear to BackColor, then the internal slider
      ' renders into the same Graphics.
      e.Graphics.Clear(BackColor)
      m_slider.Render(e.Graphics)
      If Not Enabled Then
        ' When disabled, a wash of the back colour at alpha 150 over the whole client area fades
        ' the rendered slider.
        Using brush As New SolidBrush(Color.FromArgb(150, BackColor))
          e.Graphics.FillRectangle(brush, ClientRectangle)
        End Using
      End If
    End Sub
    ''' <summary>
    ''' Nothing more is drawn in the paint pass; OnPaintBackground has done all of it.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
    End Sub
    Protected Overrides Sub OnLayout(ByVal e As LayoutEventArgs)
      MyBase.OnLayout(e)
      ' The base constructor lays the control out before the slider field is set.
      If m_slider Is Nothing Then Return
      ' The slider bounds shrink by Padding; a 200 by 24 control with padding 4 on every side
      ' gives a slider rectangle from (4,4) to (196,20).
      m_slider.Bounds = Rectangle.FromLTRB(Padding.Left, Padding.Top, Width - Padding.Right, Height - Padding.Bottom)
      Invalidate()
    End Sub
    Protected Overrides Sub OnFontChanged(ByVal e As EventArgs)
      MyBase.OnFontChanged(e)
      ' Guarded like OnLayout, for calls that arrive while the base class is still constructing.
      If m_slider Is Nothing Then Return
      m_slider.Font = Font
      Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
      MyBase.OnMouseDown(e)
      ' Taking focus on a press lets the arrow keys reach OnKeyDown afterwards.
      Focus()
      ' Repaints only when the slider reports that the press changed something.
      If m_slider.MouseDown(e, e.Location) Then Invalidate()
    End Sub
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
      MyBase.OnMouseMove(e)
      ' No Invalidate follows a move; value changes repaint through the Refresh in
      ' InternalSliderValueChanged.
      m_slider.MouseMove(e, e.Location)
    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
      MyBase.OnMouseUp(e)
      If m_slider.MouseUp(e, e.Location) Then Invalidate()
    End Sub
    Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
      ' Modifier bits are masked off, so Shift+Left counts too. Returning True keeps these keys
      ' from moving focus, so they reach OnKeyDown.
      Select Case keyData And Keys.KeyCode
        Case Keys.Left, Keys.Right, Keys.Up, Keys.Down, Keys.Home, Keys.End
          Return True
      End Select
      Return MyBase.IsInputKey(keyData)
    End Function
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
      ' Keys the slider consumes stop here; every other key goes to the base class.
      If m_slider.KeyDown(e) Then
        e.Handled = True
        Return
      End If
      MyBase.OnKeyDown(e)
    End Sub

#Region "Text input"
    Protected Overrides Function Input_Supply() As String
      ' The text box opens with the current value in its full Decimal form.
      Return m_slider.Value.ToString()
    End Function
    Protected Overrides Function Input_Parse(ByVal text As String) As Boolean
      Dim val As Double
      ' Only checks that the text converts; the parsed number is thrown away and converted again
      ' in Input_Assign.
      Return GH_Convert.ToDouble(text, val, GH_Conversion.Secondary)
    End Function
    Protected Overrides Sub Input_Assign(ByVal text As String)
      Dim val As Double
      If Not GH_Convert.ToDouble(text, val, GH_Conversion.Secondary) Then Return
      ' Clamps to the Decimal range before converting, so a huge entry such as 1e30 lands at the
      ' top of that range.
      m_slider.Value = Convert.ToDecimal(Math.Max(Math.Min(val, Decimal.MaxValue), Decimal.MinValue))
      ' FixValue runs first; OnValueChanged(False) then reports the typed value to listeners as a
      ' final, not an intermediate, change.
      m_slider.FixValue()
      m_slider.OnValueChanged(False)
    End Sub
#End Region
  End Class
End Namespace

Namespace Grasshopper.GUI.Base
  ''' <summary>
  ''' The slider control under the name used by the number settings pages.
  ''' </summary>
  Public Class GH_Slider
    Inherits Grasshopper.GUI.GH_Slider
  End Class
End Namespace
