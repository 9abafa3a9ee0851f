''' <summary>
''' Pairs two numeric inputs, frequency and range, with a close label, and turns their UI events
''' into two higher-level events: MutationChanged when either value changes and MutationRemoved when
''' the label is clicked. The integer properties round the decimal control values on read and clamp
''' into each control's own bounds on write, so a setter that changes a value also raises
''' MutationChanged.
''' </summary>
Public Class Galapagos_MutationUI
    Public Event MutationChanged(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event MutationRemoved(ByVal sender As Object, ByVal e As System.EventArgs)

    Private Sub lblClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lblClose.Click
        RaiseEvent MutationRemoved(Me, New EventArgs)
    End Sub

    Public Property Frequency() As Integer
        Get
            ' Convert.ToInt32 rounds a decimal to the nearest even integer, so 2.5 reads as 2.
            Return Convert.ToInt32(numFrequency.Value)
        End Get
        Set(ByVal value As Integer)
            Dim val As Decimal = value
            ' Clamping is needed because assigning a Value outside Minimum..Maximum throws; with
            ' bounds 0 to 100, an input of 150 becomes 100.
            val = Math.Max(val, numFrequency.Minimum)
            val = Math.Min(val, numFrequency.Maximum)
            numFrequency.Value = val
        End Set
    End Property
    Public Property Range() As Integer
        Get
            Return Convert.ToInt32(numRange.Value)
        End Get
        Set(ByVal value As Integer)
            Dim val As Decimal = value
            val = Math.Max(val, numRange.Minimum)
            val = Math.Min(val, numRange.Maximum)
            numRange.Value = val
        End Set
    End Property

    Private Sub numFrequency_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numFrequency.ValueChanged
        RaiseEvent MutationChanged(Me, New EventArgs)
    End Sub
    Private Sub numRange_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles numRange.ValueChanged
        RaiseEvent MutationChanged(Me, New EventArgs)
    End Sub

End Class
