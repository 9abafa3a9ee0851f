' Edits the settings of a control knob (name, display format, value, minimum, maximum, full-turn
' range, decimal places and whether the value is limited) through text boxes, digit scrollers and
' a slider, exposing each as a property for the caller to set before showing and to read back
' afterwards. The requested value, minimum and maximum are kept in cache fields separate from what
' the scrollers show. ApplyLimits rebuilds the shown value from that cache, and
' AdjustMinimum/AdjustMaximum keep a gap between minimum and maximum. The m_busy flag stops
' scroller change events raised during these updates from overwriting the caches, and every user
' edit sets the Modified flag.
Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI
Public Class GH_ControlKnobOptionsForm

  ''' <summary>
  ''' Set by every control change handler. Callers read it through Modified to learn whether
  ''' anything was edited.
  ''' </summary>
  Private m_modified As Boolean = False

  Private Sub GH_ControlKnobOptionsForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    ' Assigning NameTextBox.Text or DisplayTextBox.Text before the form loads raises TextChanged,
    ' which sets the flag. Clearing it here discards those setup changes.
    m_modified = False
  End Sub

  Public ReadOnly Property Modified As Boolean
    Get
      Return m_modified
    End Get
  End Property
  Public Property KnobName As String
    Get
      Return Me.NameTextBox.Text
    End Get
    Set(value As String)
      Me.NameTextBox.Text = value
    End Set
  End Property
  Public Property DisplayFormat As String
    Get
      Return Me.DisplayTextBox.Text
    End Get
    Set(value As String)
      Me.DisplayTextBox.Text = value
    End Set
  End Property

  Public Property Value As Decimal
    Get
      Return ValueScroller.Value
    End Get
    Set(value As Decimal)
      ' Only the cache is stored here. ApplyLimits then puts it into ValueScroller, clamped to the
      ' minimum and maximum when limiting is on.
      m_cacheVal = value
      ApplyLimits()
    End Set
  End Property
  Public Property MinimumValue As Decimal
    Get
      Return MinimumScroller.Value
    End Get
    Set(value As Decimal)
      m_cacheMin = value

      MinimumScroller.Value = value
      ' If the new minimum no longer sits below the maximum, this pushes the maximum up before the
      ' value is re-limited.
      AdjustMaximum()

      ApplyLimits()
    End Set
  End Property
  Public Property MaximumValue As Decimal
    Get
      Return MaximumScroller.Value
    End Get
    Set(value As Decimal)
      m_cacheMax = value

      MaximumScroller.Value = value
      AdjustMinimum()

      ApplyLimits()
    End Set
  End Property
  Public Property Range As Decimal
    Get
      Return FullTurnScroller.Value
    End Get
    Set(value As Decimal)
      FullTurnScroller.Value = value
    End Set
  End Property
  Public Property Decimals As Integer
    Get
      Return CInt(DecimalSlider.Value)
    End Get
    Set(value As Integer)
      DecimalSlider.Value = value
      ' The handler ignores its event arguments, so passing Nothing here reapplies the precision
      ' and the cached values.
      DecimalSlider_ValueChanged(DecimalSlider, Nothing)
    End Set
  End Property
  Public Property LimitValue As Boolean
    Get
      Return LimitBox.Checked
    End Get
    Set(value As Boolean)
      LimitBox.Checked = value
      ApplyLimits()
    End Set
  End Property

  ''' <summary>
  ''' When limiting is on, ValueScroller is bounded by the minimum and maximum scrollers. When it is
  ''' off, the bounds are removed, the two scrollers are tinted to look inactive, and the cached
  ''' value is shown unchanged.
  ''' </summary>
  Private Sub ApplyLimits()
    If LimitValue Then

      MinimumScroller.BackColor = SystemColors.Control
      MaximumScroller.BackColor = SystemColors.Control

      ValueScroller.MinimumValue = MinimumScroller.Value
      ValueScroller.MaximumValue = MaximumScroller.Value

      ' The clamp starts from the cache, not from the value now shown. With a cached value of 5,
      ' min 0 and max 3, the scroller shows 3. Raising max to 10 then shows 5 again.
      Dim x As Decimal = m_cacheVal
      x = Math.Max(x, MinimumValue)
      x = Math.Min(x, MaximumValue)
      ValueScroller.Value = x

    Else

      MinimumScroller.BackColor = GH_GraphicsUtil.BlendColour(SystemColors.Control, SystemColors.ControlDark, 0.5)
      MaximumScroller.BackColor = GH_GraphicsUtil.BlendColour(SystemColors.Control, SystemColors.ControlDark, 0.5)

      ValueScroller.MinimumValue = Decimal.MinValue
      ValueScroller.MaximumValue = Decimal.MaxValue
      ValueScroller.Value = m_cacheVal

    End If
  End Sub

  ''' <summary>
  ''' Requested values. The scrollers may show them adjusted by clamping or by the min/max gap.
  ''' </summary>
  Private m_cacheVal As Decimal = 0
  Private m_cacheMin As Decimal = 0
  Private m_cacheMax As Decimal = 1
  ''' <summary>
  ''' Keeps the minimum at least ten epsilons below the maximum, using the requested minimum where
  ''' it fits. With an epsilon of 0.01, a maximum of 5 and a cached minimum of 6, the minimum
  ''' becomes 4.9.
  ''' </summary>
  Private Sub AdjustMinimum()
    Dim max As Decimal = MaximumValue
    max -= (10 * MinimumScroller.Epsilon)
    Dim x As Decimal = Math.Min(m_cacheMin, max)
    If MinimumValue <> x Then
      MinimumScroller.Value = x
    End If
  End Sub
  ''' <summary>
  ''' Mirrors AdjustMinimum, keeping the maximum at least ten epsilons above the minimum.
  ''' </summary>
  Private Sub AdjustMaximum()
    Dim min As Decimal = MinimumValue
    min += (10 * MaximumScroller.Epsilon)
    Dim x As Decimal = Math.Max(m_cacheMax, min)
    If MaximumValue <> x Then
      MaximumScroller.Value = x
    End If
  End Sub

  Private Sub NameTextBox_TextChanged(sender As Object, e As EventArgs) Handles NameTextBox.TextChanged
    m_modified = True
  End Sub
  Private Sub DisplayTextBox_TextChanged(sender As Object, e As EventArgs) Handles DisplayTextBox.TextChanged
    m_modified = True
  End Sub

  Private Sub LimitBox_CheckedChanged(sender As Object, e As EventArgs) Handles LimitBox.CheckedChanged
    ApplyLimits()
    m_modified = True
  End Sub

  ''' <summary>
  ''' True while the form itself is setting scroller values, so their ValueChanged handlers leave
  ''' the caches alone.
  ''' </summary>
  Private m_busy As Boolean = False
  Private Sub MinimumScroller_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles MinimumScroller.ValueChanged
    If Not m_busy Then
      m_busy = True
      m_modified = True
      m_cacheMin = e.Value
      AdjustMaximum()
      ApplyLimits()
      m_busy = False
    End If
  End Sub
  Private Sub MaximumScroller_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles MaximumScroller.ValueChanged
    If Not m_busy Then
      m_busy = True
      m_modified = True
      m_cacheMax = e.Value
      AdjustMinimum()
      ApplyLimits()
      m_busy = False
    End If
  End Sub
  Private Sub ValueScroller_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles ValueScroller.ValueChanged
    If Not m_busy Then
      ' Skipped while m_busy is set, so a value clamped by ApplyLimits during a minimum or maximum
      ' edit does not replace the cached value.
      m_modified = True
      m_cacheVal = e.Value
    End If
  End Sub
  Private Sub FullTurnScroller_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles FullTurnScroller.ValueChanged
    m_modified = True
  End Sub

  Private Sub DecimalSlider_ValueChanged(sender As Object, e As GH_SliderEventArgs) Handles DecimalSlider.ValueChanged
    m_modified = True
    m_busy = True

    FullTurnScroller.DecimalPlaces = Decimals
    MinimumScroller.DecimalPlaces = Decimals
    MaximumScroller.DecimalPlaces = Decimals
    ValueScroller.DecimalPlaces = Decimals

    ' The cached values are reassigned after the precision changes. m_busy keeps the resulting
    ' change events from altering the caches.
    MinimumScroller.Value = m_cacheMin
    MaximumScroller.Value = m_cacheMax
    ValueScroller.Value = m_cacheVal

    AdjustMaximum()
    ApplyLimits()

    m_busy = False
  End Sub
End Class
End Namespace
