' Hosts three digit scrollers for a lower limit, an upper limit and a value, and keeps them
' consistent as the user drags any of them. SetupValues seeds both a fixed original snapshot and a
' working snapshot, then loads the scrollers with event handling switched off. Each limit handler
' reads the scrollers, pushes the other limit and the value back into range, and raises either
' OnValueChanged or OnLimitsChanged. The working snapshot is refreshed only when a change is
' final, so during a drag the other scrollers can spring back toward their last committed values.
Imports Grasshopper.Kernel
Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI
''' <summary>
''' <para>GH_NumericScrollerValueEditor provides a UI for editing number scroller
''' parameters in a consistent and predictable manner.</para>
''' </summary>
Public Class GH_NumericScrollerValueEditor
    Implements IGH_Embeddable

    ''' <summary>
    ''' Bundles a range and a value so a whole scroller state can be captured and compared in one
    ''' step.
    ''' </summary>
    Private Structure GH_LimitedNumber
        Public Lower As Decimal
        Public Upper As Decimal
        Public Value As Decimal
        Public Sub New(lower As Decimal, upper As Decimal, value As Decimal)
            Me.Lower = lower
            Me.Upper = upper
            Me.Value = value
        End Sub
        Public Sub New(other As GH_LimitedNumber)
            Me.Lower = other.Lower
            Me.Upper = other.Upper
            Me.Value = other.Value
        End Sub

        ''' <summary>
        ''' Decimal.MinValue in every field marks a state that has not been set up; both snapshots
        ''' start this way until SetupValues runs.
        ''' </summary>
        Public Shared ReadOnly Property Unset As GH_LimitedNumber
            Get
                Return New GH_LimitedNumber(Decimal.MinValue, Decimal.MinValue, Decimal.MinValue)
            End Get
        End Property
        Public ReadOnly Property IsZero As Boolean
            Get
                If Lower <> 0.0D Then Return False
                If Upper <> 0.0D Then Return False
                If Value <> 0.0D Then Return False
                Return True
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                If Lower = Decimal.MinValue Then Return True
                If Upper = Decimal.MinValue Then Return True
                If Value = Decimal.MinValue Then Return True
                Return False
            End Get
        End Property
    End Structure


#Region " Fields "

    ''' <summary>
    ''' Snapshot from the last SetupValues call; the UI handlers never change it, and it backs the
    ''' Original* properties.
    ''' </summary>
    Private m_base_state As GH_LimitedNumber = GH_LimitedNumber.Unset
    ''' <summary>
    ''' Last committed state, updated by SetupValues and by each non-intermediate scroller change.
    ''' The limit handlers clamp against it, so an intermediate drag pulls the other scrollers back
    ''' toward it.
    ''' </summary>
    Private m_temp_state As GH_LimitedNumber = GH_LimitedNumber.Unset
    ''' <summary>
    ''' Cleared while code writes to the scrollers, so the ValueChanged events those writes cause
    ''' are ignored instead of re-entering the handlers.
    ''' </summary>
    Private m_handleEvents As Boolean = True

#End Region

#Region " Events "

    Private Sub GH_NumericScrollerValueEditor_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub

    ''' <summary>
    ''' Sets the limits, decimal places and values.
    ''' </summary>
    Public Sub SetupValues(lower As Decimal, upper As Decimal, value As Decimal, decimals As Integer)
        ' Reversed limits are swapped, so passing 10 and 2 gives a range of 2 to 10; the value
        ' itself is not clamped by this method.
        If lower > upper Then
            Dim tmp As Decimal = lower
            lower = upper
            upper = tmp
        End If

        numLower.DecimalPlaces = decimals
        numUpper.DecimalPlaces = decimals
        numValue.DecimalPlaces = decimals

        m_base_state.Lower = lower
        m_base_state.Upper = upper
        m_base_state.Value = value

        m_temp_state.Lower = lower
        m_temp_state.Upper = upper
        m_temp_state.Value = value

        m_handleEvents = False
        numLower.Value = lower
        numUpper.Value = upper

        ' The range is set before the value, so the value is applied against the new limits rather
        ' than the previous ones.
        numValue.MinimumValue = lower
        numValue.MaximumValue = upper
        numValue.Value = value
        m_handleEvents = True
    End Sub

    ''' <summary>
    ''' Gets the current lower limit.
    ''' </summary>
    Public ReadOnly Property LowerLimit As Decimal
        Get
            ' Reads the live scroller, which can differ from OriginalLowerLimit once the user has
            ' edited it.
            Return numLower.Value
        End Get
    End Property
    ''' <summary>
    ''' Gets the current upper limit.
    ''' </summary>
    Public ReadOnly Property UpperLimit As Decimal
        Get
            Return numUpper.Value
        End Get
    End Property
    ''' <summary>
    ''' Gets the current value.
    ''' </summary>
    Public ReadOnly Property Value As Decimal
        Get
            Return numValue.Value
        End Get
    End Property

    ''' <summary>
    ''' Gets the original lower limit.
    ''' </summary>
    Public ReadOnly Property OriginalLowerLimit As Decimal
        Get
            Return m_base_state.Lower
        End Get
    End Property
    ''' <summary>
    ''' Gets the original upper limit.
    ''' </summary>
    Public ReadOnly Property OriginalUpperLimit As Decimal
        Get
            Return m_base_state.Upper
        End Get
    End Property
    ''' <summary>
    ''' Gets the original value.
    ''' </summary>
    Public ReadOnly Property OriginalValue As Decimal
        Get
            Return m_base_state.Value
        End Get
    End Property

#End Region

#Region " UI Events "

    ''' <summary>
    ''' Focus entering any child scroller is reported as focus on the editor itself.
    ''' </summary>
    Private Sub Control_Enter(sender As Object, e As EventArgs) Handles numLower.Enter, numUpper.Enter, numValue.Enter
        MyBase.InvokeGotFocus(Me, e)
    End Sub

    Private Function CurrentState() As GH_LimitedNumber
        Return New GH_LimitedNumber(Me.numLower.Value, Me.numUpper.Value, Me.numValue.Value)
    End Function

    Private Sub numLower_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles numLower.ValueChanged
        If Not m_handleEvents Then Return

        m_handleEvents = False
        ' The lower scroller already holds its new value here, so oldState has the new lower limit
        ' but the old upper limit and value.
        Dim oldState As GH_LimitedNumber = Me.CurrentState()

        Dim tol As Decimal = numUpper.Epsilon

        ' The upper limit returns toward its committed value but stays one Epsilon above the new
        ' lower. With committed 0, 10, 5 and Epsilon 0.01, dragging lower to 12 gives upper 12.01
        ' and value 12; dragging back to 3 gives upper min(10, 12.01) = 10 and value 5 again.
        Dim upval As Decimal = Math.Min(m_temp_state.Upper, oldState.Upper)
        upval = Math.Max(upval, oldState.Lower + tol)
        If numUpper.Value <> upval Then
            numUpper.Value = upval
            numUpper.Refresh()
        End If

        ' The value scroller's range follows the limits after they have been adjusted, and before
        ' the value is set, so the value is not clamped to the old range.
        numValue.MinimumValue = numLower.Value
        numValue.MaximumValue = numUpper.Value

        ' The value follows the same pattern but clamps to the lower limit itself, without the
        ' tolerance.
        Dim valval As Decimal = Math.Min(m_temp_state.Value, oldState.Value)
        valval = Math.Max(valval, oldState.Lower)
        If numValue.Value <> valval Then
            numValue.Value = valval
            numValue.Refresh()
        End If

        Dim newState As GH_LimitedNumber = CurrentState()

        ' Exactly one event fires per handled change: OnValueChanged when the value had to move,
        ' otherwise OnLimitsChanged.
        If newState.Value <> oldState.Value Then
            RaiseEvent OnValueChanged(Me, newState.Lower, newState.Upper, newState.Value)
        Else
            RaiseEvent OnLimitsChanged(Me, newState.Lower, newState.Upper, newState.Value)
        End If

        ' Only a final change becomes the new baseline; intermediate drag steps leave m_temp_state
        ' alone so the spring-back above keeps working.
        If Not e.Intermediate Then
            m_temp_state = CurrentState()
        End If

        m_handleEvents = True
    End Sub

    Private Sub numUpper_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles numUpper.ValueChanged
        If Not m_handleEvents Then Return

        m_handleEvents = False
        Dim oldState As GH_LimitedNumber = Me.CurrentState()

        Dim tol As Decimal = numUpper.Epsilon

        ' Mirror of the lower handler: the lower limit returns toward its committed value but
        ' stays one Epsilon below the new upper. With committed lower 0, upper dragged to -5 and
        ' Epsilon 0.01, lower becomes min(0, -5.01) = -5.01.
        Dim lowval As Decimal = Math.Max(m_temp_state.Lower, oldState.Lower)
        lowval = Math.Min(lowval, oldState.Upper - tol)
        If numLower.Value <> lowval Then
            numLower.Value = lowval
            numLower.Refresh()
        End If

        numValue.MinimumValue = numLower.Value
        numValue.MaximumValue = numUpper.Value

        ' The value returns toward its committed value from above and is capped at the new upper
        ' limit.
        Dim valval As Decimal = Math.Max(m_temp_state.Value, oldState.Value)
        valval = Math.Min(valval, oldState.Upper)
        If numValue.Value <> valval Then
            numValue.Value = valval
            numValue.Refresh()
        End If

        Dim newState As GH_LimitedNumber = CurrentState()

        If newState.Value <> oldState.Value Then
            RaiseEvent OnValueChanged(Me, newState.Lower, newState.Upper, newState.Value)
        Else
            RaiseEvent OnLimitsChanged(Me, newState.Lower, newState.Upper, newState.Value)
        End If

        If Not e.Intermediate Then
            m_temp_state = CurrentState()
        End If

        m_handleEvents = True
    End Sub

    ''' <summary>
    ''' A value change moves neither limit, so nothing is adjusted here; event handling is not
    ''' suspended because no scroller is written.
    ''' </summary>
    Private Sub numValue_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles numValue.ValueChanged
        If Not m_handleEvents Then Return

        If Not e.Intermediate Then
            m_temp_state = CurrentState()
        End If

        RaiseEvent OnValueChanged(Me, numLower.Value, numUpper.Value, numValue.Value)
    End Sub

    ''' <summary>
    ''' Both events carry the full state after any adjustment, so listeners receive limits and value
    ''' together.
    ''' </summary>
    Public Event OnValueChanged(sender As GH_NumericScrollerValueEditor, lower As Decimal, upper As Decimal, value As Decimal)
    Public Event OnLimitsChanged(sender As GH_NumericScrollerValueEditor, lower As Decimal, upper As Decimal, value As Decimal)

#End Region

#Region " IGH_Embeddable "

    Public Sub PrepareForCancel() Implements IGH_Embeddable.PrepareForCancel
    End Sub

    Public Sub PrepareForCommit() Implements IGH_Embeddable.PrepareForCommit
    End Sub

#End Region

End Class
End Namespace
