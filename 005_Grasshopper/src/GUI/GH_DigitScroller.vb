Imports System.Drawing
Imports System.ComponentModel
Imports Grasshopper.GUI.Base
Imports Grasshopper.Kernel
Imports System
Imports Grasshopper

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Represents a numeric scroller control.
  ''' </summary>
  <DefaultEvent("ValueChanged")> Public Class GH_DigitScroller
    Inherits GH_TextInputBaseControl

#Region " Private data "

    Private m_scroller As New GH_DigitScrollerBase
    Private m_presets As New GH_NumberPresets

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets or sets the minimum boundary for this scroller.
    ''' Inputs to the scroller may not be smaller than this boundary.
    ''' </summary>
    <Category("Numerics")>
    Public Property MinimumValue As Decimal
      Get
        Return m_scroller.MinimumValue
      End Get
      Set(value As Decimal)
        m_scroller.MinimumValue = value
        Me.Invalidate()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the maximum boundary for this scroller.
    ''' Inputs to the scroller may not be larger than this boundary.
    ''' </summary>
    <Category("Numerics")>
    Public Property MaximumValue As Decimal
      Get
        Return m_scroller.MaximumValue
      End Get
      Set(value As Decimal)
        m_scroller.MaximumValue = value
        Me.Invalidate()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the current value of this scroller.
    ''' </summary>
    <Category("Numerics")>
    Public Property Value As Decimal
      Get
        Return m_scroller.Value
      End Get
      Set(value As Decimal)
        m_scroller.Value = value
        Me.Invalidate()
      End Set
    End Property

    ''' <summary>
    ''' Gets the minimum distinguishable difference between two values.
    ''' </summary>
    Public ReadOnly Property Epsilon As Decimal
      Get
        Return m_scroller.Epsilon
      End Get
    End Property

    ''' <summary>
    ''' Gets or sets the number of digits this scroller can change.
    ''' If Digits is 2 and Radix is also 2, then the biggest number representable is 3, or b'11'.
    ''' If Digits is 7 and Radix is 2, then the biggest number representable is 127 or b'1111111'.
    ''' </summary>
    <Category("Numerics")>
    Public Property Digits As Integer
      Get
        Return m_scroller.Digits
      End Get
      Set(value As Integer)
        m_scroller.Digits = value
        Me.Invalidate()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the numeral radix of this scroller's input and output values.
    ''' Common radices are 2 (binary), 8 (octal), 10 (decimal) and 16 (hexadecimal).
    ''' </summary>
    <Category("Numerics")>
    Public Property Radix As Integer
      Get
        Return m_scroller.Radix
      End Get
      Set(value As Integer)
        m_scroller.Radix = value
        Me.Invalidate()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the number of decimal places displayed by this scroller.
    ''' </summary>
    <Category("Numerics")>
    Public Property DecimalPlaces As Integer
      Get
        Return m_scroller.DecimalPlaces
      End Get
      Set(value As Integer)
        m_scroller.DecimalPlaces = value
        Me.Invalidate()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether or not motion should be amplified.
    ''' </summary>
    <Category("Interaction")> <DefaultValue(False)>
    Public Property Amplify As Boolean
      Get
        Return m_scroller.AmplifyMotion
      End Get
      Set(value As Boolean)
        m_scroller.AmplifyMotion = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether or not the user is allowed to initiate
    ''' text entry with a simple mouse double-click.
    ''' </summary>
    <Category("Interaction")>
    Public Property AllowTextInput As Boolean
      Get
        Return m_scroller.AllowTextInput
      End Get
      Set(value As Boolean)
        m_scroller.AllowTextInput = value
        Me.Invalidate()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether or not the user is allowed to change
    ''' the radix of this scroller by dragging a digit's label up or down.
    ''' </summary>
    <Category("Interaction")>
    Public Property AllowRadixDrag As Boolean
      Get
        Return m_scroller.AllowRadixDrag
      End Get
      Set(value As Boolean)
        m_scroller.AllowRadixDrag = value
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value that will be prepended to the number.
    ''' </summary>
    <Category("Display")>
    Public Property Prefix As String
      Get
        Return m_scroller.Prefix
      End Get
      Set(value As String)
        m_scroller.Prefix = value
        Me.Invalidate()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets the value that will be appended to the number.
    ''' </summary>
    <Category("Display")>
    Public Property Suffix As String
      Get
        Return m_scroller.Suffix
      End Get
      Set(value As String)
        m_scroller.Suffix = value
        Me.Invalidate()
      End Set
    End Property

    ''' <summary>
    ''' Gets or sets a method by which the digits of the slider will be aligned.
    ''' </summary>
    <Category("Display")> <DefaultValue(GetType(GH_DigitAlign), "Center")>
    Public Property DigitAlign As GH_DigitAlign
      Get
        Return m_scroller.DigitAlign
      End Get
      Set(value As GH_DigitAlign)
        m_scroller.DigitAlign = value
        Me.Invalidate()
      End Set
    End Property

    ''' <summary>
    ''' Gets direct access to the internal base scroller.
    ''' Use this only if you must, it is easy to confuse the two layers of scroller objects.
    ''' </summary>
    Public ReadOnly Property DigitScroller As GH_DigitScrollerBase
      Get
        ' Changes made through this instance skip this control's own Invalidate calls. The control
        ' repaints only when the base scroller raises Invalidated.
        Return m_scroller
      End Get
    End Property

    ''' <summary>
    ''' Gets the item collection from which preset values can be picked.
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property Presets As GH_NumberPresets
      Get
        Return m_presets
      End Get
    End Property

#End Region

#Region " Events "

    ''' <summary>
    ''' Represents the method that will handle the ValueChanged event of a GH_DigitScroller.
    ''' </summary>
    Public Delegate Sub ValueChangedEventHandler(sender As Object, e As GH_DigitScrollerEventArgs)

    Public Event ValueChanged As ValueChangedEventHandler

#End Region

#Region " Constructor and Initialization "

    Public Sub New()
      Me.Name = "GH_DigitScroller"

      ' The font is copied here and kept in sync by GH_Scroller_FontChanged.
      m_scroller.Font = Me.Font
      ' These handlers forward the base scroller's value changes and repaint requests to this
      ' control.
      AddHandler m_scroller.ValueChanged, AddressOf Me.InternalScrollerValueChanged
      AddHandler m_scroller.Invalidated, AddressOf Me.InternalScrollerInvalidated
    End Sub

    Private Sub GH_NumericScroller_Load(sender As Object, e As EventArgs) Handles Me.Load
      ' Load uses the whole client rectangle. Padding is applied only once the padding or size
      ' changes.
      m_scroller.Bounds = Me.ClientRectangle
      m_scroller.Font = Me.Font
    End Sub

#End Region

#Region " Event Handlers "

    Private Sub InternalScrollerValueChanged(sender As Object, e As GH_DigitScrollerEventArgs)
      ' Refresh repaints synchronously, so the new value is on screen before any ValueChanged
      ' handler runs.
      Me.Refresh()
      ' The sender is replaced with this control so subscribers never see the internal base
      ' scroller, while the event data is passed on unchanged.
      RaiseEvent ValueChanged(Me, e)
    End Sub
    Private Sub InternalScrollerInvalidated(sender As Object, e As EventArgs)
      Me.Invalidate()
    End Sub

#End Region

#Region " Painting and Layout "

    ''' <summary>
    ''' Paints the background of this control.
    ''' </summary>
    ''' <param name="e">Event data.</param>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
      ' All drawing happens in the background pass, and OnPaint is left empty so nothing is
      ' painted over it.
      e.Graphics.Clear(Me.BackColor)

      ' Colours are copied from the control on every paint, so ForeColor and BackColor changes
      ' need no separate handler.
      m_scroller.TextColour = Me.ForeColor
      m_scroller.DrawBackground = True
      m_scroller.DrawBorder = False

      ' ContainsFocus is also true while a child control has focus, so the raised look remains
      ' during text entry.
      If (Me.ContainsFocus) Then
        m_scroller.DrawShadows = True
        m_scroller.TopColour = GH_GraphicsUtil.OffsetColour(Me.BackColor, 50)
        m_scroller.BottomColour = GH_GraphicsUtil.OffsetColour(Me.BackColor, -80)
        m_scroller.ShadowColour = Color.FromArgb(50, Color.Black)
        m_scroller.ShadowSize = New Padding(0, 6, 0, 4)
      Else
        ' When unfocused, the top and bottom colours both equal BackColor, so the gradient is
        ' flat.
        m_scroller.DrawShadows = False
        m_scroller.TopColour = Me.BackColor

        m_scroller.BottomColour = Me.BackColor
      End If

      e.Graphics.TextRenderingHint = GH_TextRenderingConstants.GH_CrispText
      m_scroller.Render(e.Graphics)

      'draw transparent rectangle
      If (Not Me.Enabled) Then
        ' The overlay is drawn after the digits but before the border, so the border keeps its
        ' full ForeColor while disabled. The alpha of 150 lets the digits show through faintly.
        Dim _disabledBrush As _
            New SolidBrush(Color.FromArgb(150, Me.BackColor))
        e.Graphics.FillRectangle(_disabledBrush, Me.ClientRectangle)
        _disabledBrush.Dispose()
      End If

      Dim p As New Pen(Me.ForeColor)
      ' The right and bottom edges of a one-pixel rectangle fall at x + width, so subtracting 1
      ' keeps them inside the client area. On a control 100 pixels wide, the right edge lands on
      ' pixel 99.
      e.Graphics.DrawRectangle(p, 0, 0, Me.ClientSize.Width - 1, Me.ClientSize.Height - 1)
      p.Dispose()
    End Sub

    ''' <summary>
    ''' Paints the foreground of this control.
    ''' </summary>
    ''' <param name="e">Event data.</param>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
    End Sub
    Private Sub GH_Scroller_PaddingChanged(sender As Object, e As EventArgs) Handles Me.PaddingChanged
      ' The scroller's drawing area is inset by Padding. For example, width 200 with left and
      ' right padding of 4 gives 4 to 196. This must match the rectangle in
      ' GH_Scroller_SizeChanged.
      m_scroller.Bounds = Rectangle.FromLTRB(Me.Padding.Left, Me.Padding.Top, Me.Width - Me.Padding.Right, Me.Height - Me.Padding.Bottom)
      Me.Invalidate()
    End Sub
    Private Sub GH_Scroller_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
      m_scroller.Bounds = Rectangle.FromLTRB(Me.Padding.Left, Me.Padding.Top, Me.Width - Me.Padding.Right, Me.Height - Me.Padding.Bottom)
      Me.Invalidate()
    End Sub
    Private Sub GH_Scroller_FontChanged(sender As Object, e As EventArgs) Handles Me.FontChanged
      m_scroller.Font = Me.Font
      Me.Invalidate()
    End Sub

#End Region

#Region " Mouse Events "

    Private Sub GH_DigitScroller_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown

      ' Right clicks never reach the base scroller. They only open the presets menu, and only when
      ' presets exist.
      If (e.Button = MouseButtons.Right) Then
        'RightClick - Context Menu
        If (Presets.Count > 0) Then
          ' A new menu is built on every right click, so it always reflects the current presets
          ' and value.
          Dim _menu As New ToolStripDropDownMenu
          _menu.ShowImageMargin = True

          Me.Presets.PopulateMenu(_menu, Me.Value, AddressOf Me.Menu_PresetClick)

          ' An empty menu is not shown.
          If (_menu.Items.Count > 0) Then
            _menu.Show(Me, e.Location)
          End If

        End If
      Else
        'Click - Scroller Interaction
        m_scroller.MouseDown(e, e.Location)
      End If

    End Sub
    Private Sub Menu_PresetClick(sender As Object, e As EventArgs)
      Dim _item = TryCast(sender, ToolStripMenuItem)

      ' Only items whose Tag is a Decimal are acted on. PopulateMenu stores that Tag, and any
      ' other sender is ignored.
      If (_item IsNot Nothing AndAlso _item.Tag IsNot Nothing AndAlso TypeOf (_item.Tag) Is Decimal) Then
        Dim _val = CType(_item.Tag, Decimal)

        ' Picking the value that is already set raises no ValueChanged event.
        If (m_scroller.Value = _val) Then Return 'Do nothing 

        m_scroller.Value = _val
        m_scroller.OnValueChanged(False)
      End If
    End Sub


    Private Sub GH_DigitScroller_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
      m_scroller.MouseMove(e, e.Location)
    End Sub
    Private Sub GH_DigitScroller_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
      m_scroller.MouseUp(e, e.Location)
    End Sub

#End Region

#Region " Text input "

    Protected Overrides Function Input_Supply() As String
      ' The raw Decimal is formatted with the current culture, without prefix, suffix or
      ' DecimalPlaces, so the edit box shows full precision.
      Return m_scroller.Value.ToString
    End Function
    Protected Overrides Sub Input_Assign(text As String)

      Dim _val As Double = 0.0
      ' If the text does not parse, the value stays unchanged and no ValueChanged event is raised.
      If (GH_Convert.ToDouble(text, _val, GH_Conversion.Secondary) = True) Then

        ' CDec throws OverflowException outside the Decimal range, so parsed values beyond about
        ' ±7.9E+28 are clamped to the nearest Decimal limit first. For example, "1e30" becomes
        ' Decimal.MaxValue.
        If (_val > Decimal.MaxValue) Then
          m_scroller.Value = Decimal.MaxValue
        ElseIf (_val < Decimal.MinValue) Then
          m_scroller.Value = Decimal.MinValue
        Else
          ' A Decimal converted from a Double keeps at most 15 significant digits, so very long
          ' typed numbers are rounded here.
          m_scroller.Value = CDec(_val)
        End If
        ' The event is raised explicitly once the new value is stored.
        m_scroller.OnValueChanged(False)

      End If

    End Sub
    Protected Overrides Function Input_Parse(text As String) As Boolean
      Dim _val As Double = 0.0
      ' This uses the same conversion as Input_Assign, so any text accepted here will also be
      ' assigned.
      Return GH_Convert.ToDouble(text, _val, GH_Conversion.Secondary)
    End Function

#End Region

  End Class

  ''' <summary>
  ''' Represents a collection of numerical presets.
  ''' </summary>
  Public Class GH_NumberPresets

#Region " Private Data "

    ''' <summary>
    ''' These three lists run in parallel, with one entry per preset at the same index. AddPreset is
    ''' the only method that adds to them, which keeps their counts equal.
    ''' </summary>
    Private m_values As New List(Of Decimal)
    Private m_names As New List(Of String)
    Private m_desc As New List(Of String)

#End Region

#Region " Properties "

    ''' <summary>
    ''' Gets the number of presets in this collection.
    ''' </summary>
    Public ReadOnly Property Count As Integer
      Get
        Return m_values.Count
      End Get
    End Property

    ''' <summary>
    ''' Gets the value for a given index.
    ''' </summary>
    ''' <param name="index">Index of the preset.</param>
    ''' <returns>Value of the preset.</returns>
    Public Function PresetValue(index As Integer) As Decimal
      If (index < 0) Then Throw New IndexOutOfRangeException("index must be larger than or equal to zero")
      If (index >= m_values.Count) Then Throw New IndexOutOfRangeException("index must be smaller than the size of the collection")
      Return m_values(index)
    End Function
    ''' <summary>
    ''' Gets the name for a given index.
    ''' </summary>
    ''' <param name="index">Index of the preset.</param>
    ''' <returns>Name of the preset.</returns>
    Public Function PresetName(index As Integer) As String
      If (index < 0) Then Throw New IndexOutOfRangeException("index must be larger than or equal to zero")
      If (index >= m_names.Count) Then Throw New IndexOutOfRangeException("index must be smaller than the size of the collection")
      Return m_names(index)
    End Function
    ''' <summary>
    ''' Gets the description for a given index.
    ''' </summary>
    ''' <param name="index">Index of the preset.</param>
    ''' <returns>Description of the preset.</returns>
    Public Function PresetDescription(index As Integer) As String
      If (index < 0) Then Throw New IndexOutOfRangeException("index must be larger than or equal to zero")
      If (index >= m_desc.Count) Then Throw New IndexOutOfRangeException("index must be smaller than the size of the collection")
      Return m_desc(index)
    End Function

#End Region

#Region " Methods "

    ''' <summary>
    ''' Adds a numeric preset to the collection.
    ''' </summary>
    ''' <param name="name">Name of the preset.</param>
    ''' <param name="value">Value of the preset.</param>
    Public Sub AddPreset(name As String, value As Double)
      ' CDec throws OverflowException for a Double outside the Decimal range. The exception occurs
      ' before anything is added, so the lists stay aligned.
      Me.AddPreset(name, CDec(value), Nothing)
    End Sub
    ''' <summary>
    ''' Adds a numeric preset to the collection.
    ''' </summary>
    ''' <param name="name">Name of the preset.</param>
    ''' <param name="value">Value of the preset.</param>
    ''' <param name="description">Description of the preset.</param>
    Public Sub AddPreset(name As String, value As Double, description As String)
      Me.AddPreset(name, CDec(value), description)
    End Sub
    ''' <summary>
    ''' Adds a numeric preset to the collection.
    ''' </summary>
    ''' <param name="name">Name of the preset.</param>
    ''' <param name="value">Value of the preset.</param>
    Public Sub AddPreset(name As String, value As Decimal)
      ' A description of Nothing results in no tooltip on the menu item.
      Me.AddPreset(name, value, Nothing)
    End Sub
    ''' <summary>
    ''' Adds a numeric preset to the collection.
    ''' </summary>
    ''' <param name="name">Name of the preset.</param>
    ''' <param name="value">Value of the preset.</param>
    ''' <param name="description">Description of the preset.</param>
    Public Sub AddPreset(name As String, value As Decimal, description As String)
      ' Duplicate values are allowed. A duplicated current value ticks every matching menu item.
      m_values.Add(value)
      m_names.Add(name)
      m_desc.Add(description)
    End Sub

    ''' <summary>
    ''' Populates a ContextMenu with all of the numeric presets in this collection.
    ''' </summary>
    ''' <param name="menu">Menu to populate.</param>
    ''' <param name="current">Current value, this can be used to "tick" a menu item.</param>
    ''' <param name="clickDelegate">Method handler tied to the click event of newly added items.</param>
    Public Sub PopulateMenu(menu As ToolStrip, current As Decimal, clickDelegate As EventHandler)
      ' The default format puts the value after the name, for example "Half (0.5)" for name "Half"
      ' and value 0.5.
      PopulateMenu(menu, current, "{0} ({1})", clickDelegate)
    End Sub
    ''' <summary>
    ''' Populates a ContextMenu with all of the numeric presets in this collection.
    ''' </summary>
    ''' <param name="menu">Menu to populate.</param>
    ''' <param name="current">Current value, this can be used to "tick" a menu item.</param>
    ''' <param name="format">Format to use for naming the individual menu items.</param>
    ''' <param name="clickDelegate">Method handler tied to the click event of newly added items.</param>
    Public Sub PopulateMenu(menu As ToolStrip, current As Decimal, format As String, clickDelegate As EventHandler)
      ' An empty collection adds no items. The control checks the item count before showing the
      ' menu.
      For i = 0 To m_values.Count - 1

        'Format name
        Dim _name = String.Format(format, m_names(i), m_values(i))

        'Add menu item
        Dim _item As ToolStripMenuItem = GH_DocumentObject.Menu_AppendItem(menu, _name)
        ' Menu_PresetClick reads this Decimal back when the item is clicked.
        _item.Tag = m_values(i)

        'Assign tooltip
        If Not String.IsNullOrEmpty(m_desc(i)) Then
          _item.ToolTipText = m_desc(i)
        End If

        'Tick item
        If m_values(i) = current Then
          _item.Checked = True
        End If

        'Assign ClickDelegate
        If clickDelegate IsNot Nothing Then
          ' Without a delegate, the items are shown but do nothing when clicked.
          AddHandler _item.Click, clickDelegate
        End If

      Next
    End Sub

#End Region

  End Class
End Namespace
