' Edits a numeric range (lower, upper) and a value inside it, with a check box that switches range
' limiting on or off. SetupValues loads the starting numbers into both state snapshots and into
' the three digit scrollers. After that, the change handlers keep lower below upper and the value
' inside the range, then raise ValuesChanged with the adjusted numbers. m_handleEvents is False
' until Load and again after Disposed. It is also cleared while the control writes to its own
' scrollers, so those writes do not re-enter the handlers.
Imports System.Windows.Forms
Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI
  ''' <summary>
  ''' Represents an interactive control which represents a numerical range and value.
  ''' </summary>
  Partial Public Class GH_ControlKnobValueEditor
    Inherits UserControl
    Implements IGH_Embeddable

#Region " Constructor "

    ''' <summary>
    ''' Create a new value editor.
    ''' </summary>
    Public Sub New()
      ' This call is required by the Windows Form Designer.
      InitializeComponent()
    End Sub

#End Region

#Region " Inner workings "
    ''' <summary>
    ''' Event handling is switched on only here, so values set during initialization and before the
    ''' form loads raise no ValuesChanged.
    ''' </summary>
    Private Sub GH_NumericScrollerValueEditor_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
      GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
      m_handleEvents = True
    End Sub
    Private Sub GH_ControlKnobValueEditor_Disposed(sender As System.Object, e As System.EventArgs) Handles MyBase.Disposed
      m_handleEvents = False
    End Sub

    ''' <summary>
    ''' Snapshot of the limit flag, both bounds and the value, copied field by field as a value
    ''' type.
    ''' </summary>
    Private Structure GH_LimitedNumber

      Public Sub New(ByVal limit As Boolean, ByVal lower As Decimal, ByVal upper As Decimal, ByVal value As Decimal)
        Me.Limit = limit
        Me.Lower = lower
        Me.Upper = upper
        Me.Value = value
      End Sub

      Public Sub New(ByVal other As GH_LimitedNumber)
        Me.Limit = other.Limit
        Me.Lower = other.Lower
        Me.Upper = other.Upper
        Me.Value = other.Value
      End Sub

      Public Shared ReadOnly Property Unset As GH_LimitedNumber
        Get
          ' Decimal.MinValue serves as the "not set" marker in every number field; IsValid tests
          ' for it.
          Return New GH_LimitedNumber(False, Decimal.MinValue, Decimal.MinValue, Decimal.MinValue)
        End Get
      End Property

      ''' <summary>
      ''' Only the three numbers are checked; the Limit flag is ignored.
      ''' </summary>
      Public ReadOnly Property IsZero As Boolean
        Get
          If Lower <> 0D Then Return False
          If Upper <> 0D Then Return False
          If Value <> 0D Then Return False
          Return True
        End Get
      End Property

      Public ReadOnly Property IsValid As Boolean
        Get
          If Lower = Decimal.MinValue Then Return False
          If Upper = Decimal.MinValue Then Return False
          If Value = Decimal.MinValue Then Return False
          Return True
        End Get
      End Property

      Public Limit As Boolean
      Public Lower As Decimal
      Public Upper As Decimal
      Public Value As Decimal
    End Structure

    ''' <summary>
    ''' Written only by SetupValues, so the Original* properties keep returning the setup numbers
    ''' whatever the user edits.
    ''' </summary>
    Private m_base_state As GH_LimitedNumber = GH_LimitedNumber.Unset
    ''' <summary>
    ''' Last committed state. It is updated only on non-intermediate scroller changes, which lets a
    ''' drag push a neighbour and then restore it.
    ''' </summary>
    Private m_temp_state As GH_LimitedNumber = GH_LimitedNumber.Unset
    Private m_handleEvents As Boolean = False

#End Region

#Region " Properties "
    ''' <summary>
    ''' Initialize this control with a numeric range and value.
    ''' </summary>
    Public Sub SetupValues(ByVal limit As Boolean, ByVal lower As Decimal, ByVal upper As Decimal, ByVal value As Decimal, ByVal decimals As Integer)
      ' Reversed bounds are swapped, e.g. (5, 2) becomes lower 2, upper 5. The value is not
      ' clamped to them.
      If lower > upper Then
        Dim temp As Decimal = lower
        lower = upper
        upper = temp
      End If

      Me.numLower.DecimalPlaces = decimals
      Me.numUpper.DecimalPlaces = decimals
      Me.numValue.DecimalPlaces = decimals

      Me.m_base_state.Limit = limit
      Me.m_base_state.Lower = lower
      Me.m_base_state.Upper = upper
      Me.m_base_state.Value = value

      Me.m_temp_state.Limit = limit
      Me.m_temp_state.Lower = lower
      Me.m_temp_state.Upper = upper
      Me.m_temp_state.Value = value

      ' The previous flag is restored instead of set to True, so calling this before Load still
      ' leaves events off.
      Dim handleEvents As Boolean = Me.m_handleEvents
      Me.m_handleEvents = False

      Me.chkLimit.Checked = limit

      Me.numLower.Value = lower
      Me.numUpper.Value = upper

      If limit Then
        Me.numValue.MinimumValue = lower
        Me.numValue.MaximumValue = upper
      Else
        ' Unlimited mode opens the value to the whole Decimal range.
        Me.numValue.MinimumValue = -Decimal.MaxValue
        Me.numValue.MaximumValue = +Decimal.MaxValue
      End If

      Me.numValue.Value = value

      Me.m_handleEvents = handleEvents
    End Sub

    ''' <summary>
    ''' Gets the lower limit of the numeric range.
    ''' </summary>
    Public ReadOnly Property LowerLimit As Decimal
      Get
        Return Me.numLower.Value
      End Get
    End Property

    ''' <summary>
    ''' Gets the upper limit of the numeric range.
    ''' </summary>
    Public ReadOnly Property UpperLimit As Decimal
      Get
        Return Me.numUpper.Value
      End Get
    End Property

    ''' <summary>
    ''' Gets the numeric value.
    ''' </summary>
    Public ReadOnly Property Value As Decimal
      Get
        Return Me.numValue.Value
      End Get
    End Property

    ''' <summary>
    ''' Gets whether the value is limited to the range or not.
    ''' </summary>
    Public ReadOnly Property Limited As Boolean
      Get
        Return Me.chkLimit.Checked
      End Get
    End Property

    Public ReadOnly Property OriginalLowerLimit As Decimal
      Get
        Return Me.m_base_state.Lower
      End Get
    End Property
    Public ReadOnly Property OriginalUpperLimit As Decimal
      Get
        Return Me.m_base_state.Upper
      End Get
    End Property
    Public ReadOnly Property OriginalValue As Decimal
      Get
        Return Me.m_base_state.Value
      End Get
    End Property
#End Region

#Region " Events "

    Private Sub Control_Enter(sender As System.Object, e As System.EventArgs) Handles numLower.Enter, numUpper.Enter, numValue.Enter
      ' Focus entering any child scroller is reported as focus on this control.
      MyClass.InvokeGotFocus(Me, e)
    End Sub

    Private Function CurrentState() As GH_LimitedNumber
      ' Reads the numbers currently shown in the UI, not the stored snapshots.
      Return New GH_LimitedNumber(Me.chkLimit.Checked, Me.numLower.Value, Me.numUpper.Value, Me.numValue.Value)
    End Function
    Private Sub chkLimit_CheckedChanged(sender As System.Object, e As System.EventArgs) Handles chkLimit.CheckedChanged
      ' The bound editors are editable only while limiting is on. Toggling does not change
      ' m_temp_state.
      Me.numLower.Enabled = chkLimit.Checked
      Me.numUpper.Enabled = chkLimit.Checked
      If chkLimit.Checked Then
        numValue.MinimumValue = numLower.Value
        numValue.MaximumValue = numUpper.Value
      Else
        numValue.MinimumValue = -Decimal.MaxValue
        numValue.MaximumValue = +Decimal.MaxValue
      End If
      If (Me.m_handleEvents = True) Then
        RaiseEvent ValuesChanged(Me, Me.numLower.Value, Me.numUpper.Value, Me.numValue.Value)
      End If
    End Sub

    Private Sub numLower_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles numLower.ValueChanged
      If (Me.m_handleEvents = True) Then
        ' Cleared so that the writes to numUpper and numValue below do not re-enter their own
        ' handlers.
        Me.m_handleEvents = False

        ' Obtain current number from UI text.
        Dim cur_state As GH_LimitedNumber = CurrentState()
        Dim eps As Decimal = Me.numUpper.Epsilon

        ' Upper is pushed up to stay at least eps above lower, but never above the committed
        ' upper. With committed upper 10 and eps 0.01, dragging lower to 12 gives max(min(10, 10),
        ' 12.01) = 12.01. Dragging back to 5 gives max(min(10, 12.01), 5.01) = 10, so the old
        ' upper returns.
        Dim cur_upper As Decimal = Math.Min(Me.m_temp_state.Upper, cur_state.Upper)
        cur_upper = Math.Max(cur_upper, cur_state.Lower + eps)
        If Me.numUpper.Value <> cur_upper Then
          Me.numUpper.Value = cur_upper
          Me.numUpper.Refresh()
        End If

        ' Same push-and-restore rule for the value, bounded below by the new lower.
        Dim cur_value As Decimal = Math.Min(Me.m_temp_state.Value, cur_state.Value)
        cur_value = Math.Max(cur_value, cur_state.Lower)
        If Me.numValue.Value <> cur_value Then
          Me.numValue.Value = cur_value
          Me.numValue.Refresh()
        End If

        ' The value's allowed range follows the adjusted bounds.
        Me.numValue.MinimumValue = Me.numLower.Value
        Me.numValue.MaximumValue = Me.numUpper.Value

        Dim new_state As GH_LimitedNumber = CurrentState()
        ' Both branches raise ValuesChanged with the adjusted state.
        If new_state.Value <> cur_state.Value Then
          RaiseEvent ValuesChanged(Me, new_state.Lower, new_state.Upper, new_state.Value)
        Else
          RaiseEvent ValuesChanged(Me, new_state.Lower, new_state.Upper, new_state.Value)
        End If

        ' Only the end of a drag becomes the new reference for later push-and-restore.
        If e.Intermediate = False Then
          Me.m_temp_state = CurrentState()
        End If

        Me.m_handleEvents = True
      End If
    End Sub

    Private Sub numUpper_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles numUpper.ValueChanged
      If (Me.m_handleEvents = True) Then
        Me.m_handleEvents = False

        ' Obtain current number from UI text.
        Dim cur_state As GH_LimitedNumber = CurrentState()
        Dim eps As Decimal = Me.numUpper.Epsilon

        ' Mirror of the lower handler. Lower is pushed down to stay eps below upper and drifts
        ' back toward the committed lower. With committed lower 0 and eps 0.01, upper dragged to
        ' −3 gives lower −3.01; upper moved back to 4 gives lower 0.
        Dim cur_lower As Decimal = Math.Max(Me.m_temp_state.Lower, cur_state.Lower)
        cur_lower = Math.Min(cur_lower, cur_state.Upper - eps)
        If Me.numLower.Value <> cur_lower Then
          Me.numLower.Value = cur_lower
          Me.numLower.Refresh()
        End If

        ' The value is pushed down to the new upper and restored toward its committed value as
        ' upper rises again.
        Dim cur_value As Decimal = Math.Max(Me.m_temp_state.Value, cur_state.Value)
        cur_value = Math.Min(cur_value, cur_state.Upper)
        If Me.numValue.Value <> cur_value Then
          Me.numValue.Value = cur_value
          Me.numValue.Refresh()
        End If

        Me.numValue.MinimumValue = Me.numLower.Value
        Me.numValue.MaximumValue = Me.numUpper.Value

        Dim new_state As GH_LimitedNumber = CurrentState()
        If new_state.Value <> cur_state.Value Then
          RaiseEvent ValuesChanged(Me, new_state.Lower, new_state.Upper, new_state.Value)
        Else
          RaiseEvent ValuesChanged(Me, new_state.Lower, new_state.Upper, new_state.Value)
        End If

        If e.Intermediate = False Then
          Me.m_temp_state = CurrentState()
        End If

        Me.m_handleEvents = True
      End If
    End Sub

    Private Sub numValue_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles numValue.ValueChanged
      If (Me.m_handleEvents = True) Then
        ' No clamping happens here; the scroller's own minimum and maximum bound the value.
        If e.Intermediate = False Then
          Me.m_temp_state = CurrentState()
        End If

        RaiseEvent ValuesChanged(Me, Me.numLower.Value, Me.numUpper.Value, Me.numValue.Value)
      End If
    End Sub

    ''' <summary>
    ''' Listeners receive the three numbers directly, already adjusted by the handlers above.
    ''' </summary>
    Public Delegate Sub ValuesChangedEventHandler(ByVal sender As GH_ControlKnobValueEditor, ByVal lower As Decimal, ByVal upper As Decimal, ByVal value As Decimal)

    Public Event ValuesChanged As ValuesChangedEventHandler

#End Region

#Region " IGH_Embeddable "

    Public Sub PrepareForCancel() Implements IGH_Embeddable.PrepareForCancel
    End Sub

    Public Sub PrepareForCommit() Implements IGH_Embeddable.PrepareForCommit
    End Sub


#End Region

  End Class
End Namespace
