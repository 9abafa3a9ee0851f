' Edits a UV interval through four numeric boxes, which the getter combines into U and V
' intervals. Any box edit marks the interval expired, and IntervalChanged is raised only when
' Return is pressed or a box loses focus while it is expired.
Imports Grasshopper.Kernel.Types
Namespace Grasshopper.GUI
Public Class GH_Interval2DPicker

  Public Event IntervalChanged(sender As GH_Interval2DPicker, int As UVInterval)
  Public Sub OnIntervalChanged()
    ' Clearing the flag first means a Return followed by a focus loss raises the event only once.
    m_intervalexpired = False
    RaiseEvent IntervalChanged(Me, Me.Interval)
  End Sub

  Private Sub GH_Interval2DPicker_Load(sender As Object, e As System.EventArgs) Handles Me.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
  End Sub

  Public Property Interval() As UVInterval
    Get
      Return New UVInterval(New Rhino.Geometry.Interval(Convert.ToDouble(numUMin.Value), Convert.ToDouble(numUMax.Value)), _
                            New Rhino.Geometry.Interval(Convert.ToDouble(numVMin.Value), Convert.ToDouble(numVMax.Value)))
    End Get
    Set(value As UVInterval)
      ' An invalid interval resets all four boxes to zero.
      If Not value.IsValid Then
        numUMin.Value = 0
        numUMax.Value = 0
        numVMin.Value = 0
        numVMax.Value = 0
      Else
        numUMin.Value = Convert.ToDecimal(value.U.T0)
        numUMax.Value = Convert.ToDecimal(value.U.T1)
        numVMin.Value = Convert.ToDecimal(value.V.T0)
        numVMax.Value = Convert.ToDecimal(value.V.T1)
      End If
      ' Assigning the boxes fires ValueChanged and sets the flag, so it is cleared here to keep a
      ' programmatic set from raising IntervalChanged.
      m_intervalexpired = False
    End Set
  End Property

  Private m_intervalexpired As Boolean = False
  Private Sub NumBox_ValueChanged(sender As System.Object, e As System.EventArgs) Handles numUMin.ValueChanged, numUMax.ValueChanged, numVMax.ValueChanged, numVMin.ValueChanged
    m_intervalexpired = True
  End Sub
  Private Sub NumBox_KeyDown(sender As System.Object, e As System.Windows.Forms.KeyEventArgs) Handles numUMin.KeyDown, numUMax.KeyDown, numVMin.KeyDown, numVMax.KeyDown
    If m_intervalexpired Then
      Select Case e.KeyCode
        Case Keys.Return
          Me.OnIntervalChanged()
      End Select
    End If
  End Sub
  Private Sub NumBox_LostFocus(sender As System.Object, e As System.EventArgs) Handles numUMin.LostFocus, numUMax.LostFocus, numVMin.LostFocus, numVMax.LostFocus
    If m_intervalexpired Then Me.OnIntervalChanged()
  End Sub
  Private Sub NumBox_GotFocus(sender As System.Object, e As System.EventArgs) Handles numUMin.GotFocus, numUMax.GotFocus, numVMin.GotFocus, numVMax.GotFocus
    ' Focus on any box is reported as focus on the whole picker.
    Me.InvokeGotFocus(Me, e)
  End Sub
End Class
End Namespace
