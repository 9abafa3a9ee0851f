' Edits a number held between a lower and an upper limit through three numeric text boxes: one for
' each limit and one for the value. SetupValues orders the limits, loads the boxes and records the
' starting triple, which the Original properties return afterwards. When either limit changes, the
' other limit is pushed away if needed to keep at least ten scroll increments between them, and
' the new range and value are passed to the value box. Each limit handler then raises
' OnValueChanged if the value moved, otherwise OnLimitsChanged. While a limit box is being
' scrolled, a snapshot taken at scroll start is used as the baseline. b_ListenToEvents is cleared
' while this control writes to the boxes so their own ValueChanged events do not re-enter the
' handlers.
Imports Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms

Namespace Grasshopper.GUI
Public Partial Class EH_NumericScrollerValueEditor
    Inherits UserControl
    Implements IEH_Embeddable

    ''' <summary>
    ''' Holds a lower, upper and value triple, used both for the setup values and for snapshots of
    ''' the three boxes.
    ''' </summary>
    Private Class EH_LimitedNumber
        Sub New()

        End Sub

        Sub New(ByVal lower As Double, ByVal upper As Double, ByVal value As Double)
            m_lower = lower
            m_upper = upper
            m_value = value
        End Sub

        Sub New(ByVal other As EH_LimitedNumber)
            m_lower = other.m_lower
            m_upper = other.m_upper
            m_value = other.m_value
        End Sub

        Public m_lower As Double
        Public m_upper As Double
        Public m_value As Double

    End Class

    ''' <summary>
    ''' Filled only by SetupValues, after the limits are ordered; later edits in the boxes do not
    ''' change it.
    ''' </summary>
    Private m_original As New EH_LimitedNumber
    ''' <summary>
    ''' Snapshot taken when a limit box starts scrolling and cleared when it stops; Nothing means no
    ''' scroll is in progress.
    ''' </summary>
    Private m_scroll_state As EH_LimitedNumber
    Private b_ListenToEvents As Boolean = True

    Private Sub EH_NumericScrollerValueEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyClass.Load
        EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub

    Public Sub SetupValues(ByVal lower As Double, ByVal upper As Double, ByVal value As Double)
        ' Swaps the limits without a temporary, e.g. lower 5 and upper 2: lower becomes 7, upper 7
        ' - 2 = 5, then lower 7 - 5 = 2. The value is not adjusted here.
        If lower > upper Then
            lower += upper
            upper = lower - upper
            lower -= upper
        End If

        m_original.m_lower = lower
        m_original.m_upper = upper
        m_original.m_value = value

        Me.b_ListenToEvents = False


        ' The limit boxes accept anything within plus or minus 1e10; only the value box is bounded
        ' by the current limits.
        Me.numLower.Set(-10000000000.0, 10000000000.0, lower)
        Me.numUpper.Set(-10000000000.0, 10000000000.0, upper)
        Me.numValue.Set(lower, upper, value)

        Me.b_ListenToEvents = True
    End Sub

    Public WriteOnly Property Decimals() As Integer
        Set(ByVal value As Integer)
            Me.numLower.Decimals = value
            Me.numUpper.Decimals = value
            Me.numValue.Decimals = value
        End Set
    End Property

    Public WriteOnly Property Increment() As Double
        Set(ByVal value As Double)
            Me.numLower.ScrollIncrement = value
            Me.numUpper.ScrollIncrement = value
            Me.numValue.ScrollIncrement = value
        End Set
    End Property

    Public Property LowerLimit() As Double
        Get
            Return Me.numLower.Value
        End Get
        Set(ByVal value As Double)
            Me.numLower.Value = value
        End Set
    End Property

    Public Property UpperLimit() As Double
        Get
            Return Me.numUpper.Value
        End Get
        Set(ByVal value As Double)
            Me.numUpper.Value = value
        End Set
    End Property

    Public Property Value() As Double
        Get
            Return Me.numValue.Value
        End Get
        Set(ByVal value As Double)
            Me.numValue.Value = value
        End Set
    End Property


    Public ReadOnly Property OriginalLowerLimit() As Double
        Get
            Return m_original.m_lower
        End Get
    End Property

    Public ReadOnly Property OriginalUpperLimit() As Double
        Get
            Return m_original.m_upper
        End Get
    End Property

    Public ReadOnly Property OriginalValue() As Double
        Get
            Return m_original.m_value
        End Get
    End Property

    Private Sub numScroll_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles numLower.Enter, numUpper.Enter, numValue.Enter
        Me.InvokeGotFocus(Me, e)
    End Sub

    ''' <summary>
    ''' Only the two limit boxes take a snapshot; scrolling the value box does not.
    ''' </summary>
    Private Sub numScroll_OnScrollStart(ByVal sender As EH_NumericTextBox) Handles numLower.OnScrollStart, numUpper.OnScrollStart
        m_scroll_state = Me.CurrentState
    End Sub

    Private Sub numScroll_OnScrollEnd(ByVal sender As EH_NumericTextBox) Handles numLower.OnScrollEnd, numUpper.OnScrollEnd
        m_scroll_state = Nothing
    End Sub

    Private Function CurrentState() As EH_LimitedNumber
        Return New EH_LimitedNumber(Me.numLower.Value, Me.numUpper.Value, Me.numValue.Value)
    End Function

    ''' <summary>
    ''' Smallest gap kept between the limits, e.g. a scroll increment of 0.1 gives 1.0.
    ''' </summary>
    Private Function AtomicDomain() As Double
        Return 10.0 * Me.numValue.ScrollIncrement
    End Function

    Private Sub numLower_ValueChanged(ByVal sender As EH_NumericTextBox, ByVal e As EH_NumericTextBox.EH_ValueChangedEventArgs) Handles numLower.ValueChanged
        If Not Me.b_ListenToEvents Then Return
        Me.b_ListenToEvents = False

        Dim state_pre As EH_LimitedNumber = Me.CurrentState
        Dim state_post As EH_LimitedNumber
        ' The upper limit must stay at least AtomicDomain above the new lower, e.g. upper 5,
        ' increment 0.1 and new lower 4.5 give max(5, 5.5) = 5.5.
        Dim new_lower As Double = e.NewValue
        Dim new_upper As Double = e.NewValue + Me.AtomicDomain
        Dim new_value As Double = state_pre.m_value

        ' During a scroll the snapshot's upper is the baseline, so reversing direction lets the
        ' upper drop back to where it was at scroll start; the value is also restored from the
        ' snapshot.
        If m_scroll_state Is Nothing Then
            new_upper = Math.Max(state_pre.m_upper, new_upper)
        Else
            new_upper = Math.Max(m_scroll_state.m_upper, new_upper)
            new_value = m_scroll_state.m_value
        End If

        If new_upper <> state_pre.m_upper Then
            Me.numUpper.Value = new_upper
        End If

        Me.numValue.Set(new_lower, new_upper, new_value)

        state_post = Me.CurrentState
        ' Set may move the value when the range changes, so the before and after values decide
        ' which event is raised.
        If state_post.m_value <> state_pre.m_value Then
            RaiseEvent OnValueChanged(Me, state_post.m_lower, state_post.m_upper, state_post.m_value)
        Else
            RaiseEvent OnLimitsChanged(Me, state_post.m_lower, state_post.m_upper, state_post.m_value)
        End If

        Me.b_ListenToEvents = True
    End Sub

    Private Sub numUpper_ValueChanged(ByVal sender As EH_NumericTextBox, ByVal e As EH_NumericTextBox.EH_ValueChangedEventArgs) Handles numUpper.ValueChanged
        If Not Me.b_ListenToEvents Then Return
        Me.b_ListenToEvents = False

        Dim state_pre As EH_LimitedNumber = Me.CurrentState
        Dim state_post As EH_LimitedNumber
        ' Mirrors the lower handler, e.g. lower 0, increment 1 and new upper 5 give min(0, 5 - 10)
        ' = -5.
        Dim new_lower As Double = e.NewValue - Me.AtomicDomain
        Dim new_upper As Double = e.NewValue
        Dim new_value As Double = state_pre.m_value

        ' As in the lower handler, a scroll in progress measures against the snapshot's lower and
        ' value rather than the current ones.
        If m_scroll_state Is Nothing Then
            new_lower = Math.Min(state_pre.m_lower, new_lower)
        Else
            new_lower = Math.Min(m_scroll_state.m_lower, new_lower)
            new_value = m_scroll_state.m_value
        End If

        If new_lower <> state_pre.m_lower Then
            Me.numLower.Value = new_lower
        End If
        Me.numValue.Set(new_lower, new_upper, new_value)

        state_post = Me.CurrentState
        If state_post.m_value <> state_pre.m_value Then
            RaiseEvent OnValueChanged(Me, state_post.m_lower, state_post.m_upper, state_post.m_value)
        Else
            RaiseEvent OnLimitsChanged(Me, state_post.m_lower, state_post.m_upper, state_post.m_value)
        End If

        Me.b_ListenToEvents = True
    End Sub

    Private Sub numValue_ValueChanged(ByVal sender As EH_NumericTextBox, ByVal e As EH_NumericTextBox.EH_ValueChangedEventArgs) Handles numValue.ValueChanged
        ' A direct edit of the value always reports OnValueChanged, carrying the current limits.
        If Not Me.b_ListenToEvents Then Return
        RaiseEvent OnValueChanged(Me, Me.numLower.Value, Me.numUpper.Value, Me.numValue.Value)
    End Sub

    Public Event OnValueChanged(ByVal sender As EH_NumericScrollerValueEditor, ByVal lower As Double, ByVal upper As Double, ByVal value As Double)
    Public Event OnLimitsChanged(ByVal sender As EH_NumericScrollerValueEditor, ByVal lower As Double, ByVal upper As Double, ByVal value As Double)

    ''' <summary>
    ''' Forwards to all three boxes in turn; PrepareForCommit below does the same.
    ''' </summary>
    Public Sub PrepareForCancel() Implements IEH_Embeddable.PrepareForCancel
        Me.numLower.PrepareForCancel()
        Me.numUpper.PrepareForCancel()
        Me.numValue.PrepareForCancel()
    End Sub

    Public Sub PrepareForCommit() Implements IEH_Embeddable.PrepareForCommit
        Me.numLower.PrepareForCommit()
        Me.numUpper.PrepareForCommit()
        Me.numValue.PrepareForCommit()
    End Sub
End Class
End Namespace
