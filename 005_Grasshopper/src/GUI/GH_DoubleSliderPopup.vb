' Edits a number slider's settings in a dialog. Setup copies the slider's accuracy mode, limits,
' value and digit count into the controls. The change handlers keep those controls consistent with
' each other, and the OK handler writes them back to the slider. The limit, length and value boxes
' and the graphic value slider update one another through their ValueChanged events, and value
' comparisons plus a small tolerance stop the echo. The accuracy combo index (0 floating point, 1
' integers, 2 odd, 3 even) is shared state that each handler reads to choose decimals, step and
' rounding.
Imports System.Windows.Forms
Imports System.Drawing
Imports Grasshopper.Kernel.Special
Imports System.ComponentModel

Imports Grasshopper.GUI.HTML
Imports Grasshopper.GUI
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Class GH_DoubleSliderPopup

#Region " Private Fields "

  ''' <summary>
  ''' Slider being edited; assigned in Setup and read by the value handler for the caption and by
  ''' the OK handler for write-back.
  ''' </summary>
  Private m_owner As GH_NumberSlider
  ''' <summary>
  ''' Set by every edit handler; when still False at OK, the slider is left untouched and no undo
  ''' record is made.
  ''' </summary>
  Private m_changed As Boolean

#End Region

  Private Sub GH_DoubleSliderPopup_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
  End Sub

  Private Sub GH_DoubleSliderPopup_HelpButtonClicked(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.HelpButtonClicked

    ' Cancelling stops the form's default help-cursor mode, so the HTML popup opened at the cursor
    ' replaces it.
    e.Cancel = True

    Dim html_gen As New GH_HtmlFormatter
    html_gen.Title = "Number slider popup"
    html_gen.Description = "This dialog provides access to all the number slider properties. Note that all of these properties are also available through the slider menu. <BR> <BR>" + Global_Proc.lf + _
                           "<dl>" + Global_Proc.lf + _
                           "  <dt><b> Name </b></dt>" + Global_Proc.lf + _
                           "  <dd> The custom name of the slider object. </dd><BR>" + Global_Proc.lf + _
                           "  <dt><b> Limits </b></dt>" + Global_Proc.lf + _
                           "  <dd> The numeric limits (extremes) of the numeric domain. Note that the number of decimals in the limit scrollers depends on their magnitude. </dd><BR>" + Global_Proc.lf + _
                           "  <dt><b> Accuracy </b></dt>" + Global_Proc.lf + _
                           "  <dd> Sliders can either be floating point accurate or integer accurate. </dd><BR>" + Global_Proc.lf + _
                           "  <dt><b> Value </b></dt>" + Global_Proc.lf + _
                           "  <dd> The actual numeric value of the slider. This value is always contrained to the limits. </dd><BR> " + Global_Proc.lf + _
                           "</dl>"
    html_gen.ContactURI = "author@mail.example"
    html_gen.AddRemark("This dialog can be opened through the slider menu or by double-clicking the slider object.", GH_HtmlFormatterPalette.Black, GH_HtmlFormatterPalette.White)

    Dim popup As New GH_HtmlHelpPopup
    popup.LoadHTML(html_gen)
    popup.SetLocation(Cursor.Position)
    popup.Show(GH_InstanceServer.DocumentEditor)

  End Sub

  Private Sub GH_DoubleSliderPopup_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
    If e.KeyCode = Keys.Escape Then
      ' Assigning DialogResult closes a dialog shown with ShowDialog.
      Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End If
  End Sub

  Public Sub Setup(ByVal Owner As GH_NumberSlider)
    m_owner = Owner

    ' The combo indices set here follow the same 0–3 mapping that the other handlers and the OK
    ' handler use.
    Select Case Owner.SliderType
      Case GH_NumberSlider.GH_NumberSliderType.FloatingPoint : cmbAccuracy.SelectedIndex = 0
      Case GH_NumberSlider.GH_NumberSliderType.Integers : cmbAccuracy.SelectedIndex = 1
      Case GH_NumberSlider.GH_NumberSliderType.OddNumbers : cmbAccuracy.SelectedIndex = 2
      Case GH_NumberSlider.GH_NumberSliderType.EvenNumbers : cmbAccuracy.SelectedIndex = 3
    End Select

    ' Because the upper and length boxes are rewritten by SetDomainValue as the lower box changes,
    ' the lower limit is loaded first.
    numLower.Value = CDec(Owner(False))
    numUpper.Value = CDec(Owner.MaxValue(False))
    numValue.Value = CDec(Owner.SliderValue)

    sldValue.Min = Owner(False)
    sldValue.Max = Owner.MaxValue(False)
    sldValue.Value = Owner.SliderValue

    sldDigits.Value = Owner.Digits
    ' Raised explicitly so the decimal places and slider format are applied even when the digit
    ' value did not change.
    sldDigits.OnValueChanged()

    ' Loading the controls above fires their change handlers, which set the flag, so it is cleared
    ' only after all values are in place.
    m_changed = False

  End Sub

  Private Sub SetDomainValue(Optional ByVal min As Double = Double.NaN, Optional ByVal max As Double = Double.NaN)
    m_changed = True

    ' Called with neither argument, the method only marks the dialog as changed.
    If Double.IsNaN(min) AndAlso Double.IsNaN(max) Then Return
    If m_owner Is Nothing Then Return

    ' The minimum gap between the limits depends on the accuracy mode: 0.01 for floating point, 1
    ' for integers and 2 for odd or even. For example, in integer mode with the upper limit at
    ' 10.5, setting the lower limit to 10 pushes the upper limit to 11.
    Dim delta As Decimal = 0.01D
    Select Case cmbAccuracy.SelectedIndex
      Case 1 : delta = New Decimal(1)
      Case 2 : delta = New Decimal(2)
      Case 3 : delta = New Decimal(2)
    End Select

    If Not Double.IsNaN(min) Then
      'Updating the domain minimum value
      numLower.Value = CDec(min)
      If numUpper.Value < min + delta Then
        numUpper.Value = CDec(min) + delta
      End If
    Else
      'Updating the domain maximum value
      numUpper.Value = CDec(max)
      If numLower.Value > max - delta Then
        numLower.Value = CDec(max) - delta
      End If
    End If

    ' Writing the length raises its handler, which sets upper to lower plus length; that upper
    ' value is unchanged, so no further event follows.
    numLength.Value = numUpper.Value - numLower.Value

    sldValue.Min = numLower.Value
    sldValue.Max = numUpper.Value

    ' The current value is clamped into the new domain, and its change event is raised so the
    ' number box follows.
    If sldValue.Value < numLower.Value Then sldValue.Value = numLower.Value : sldValue.OnValueChanged()
    If sldValue.Value > numUpper.Value Then sldValue.Value = numUpper.Value : sldValue.OnValueChanged()

    sldValue.Refresh()
  End Sub

  Private Sub cmbAccuracy_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmbAccuracy.SelectedIndexChanged
    m_changed = True

    Select Case cmbAccuracy.SelectedIndex
      Case 1, 2, 3
        sldDigits.Enabled = False

        ' Integer, odd and even modes all show whole numbers and disable the digit slider. The odd
        ' and even cases then get step 2 and their own rounding in the second Select.
        numLower.DecimalPlaces = 0
        numUpper.DecimalPlaces = 0
        numLength.DecimalPlaces = 0
        numValue.DecimalPlaces = 0
        numValue.Increment = 1
        numValue.Value = CDec(GH_NumberSlider.MungeNumber(numValue.Value, GH_NumberSlider.GH_NumberSliderType.Integers, 0))
        sldValue.NumericFormat = "#0"
        sldValue.Refresh()

      Case Else
        sldDigits.Enabled = True
        sldDigits.OnValueChanged()
        numValue.Value = CDec(GH_NumberSlider.MungeNumber(numValue.Value, GH_NumberSlider.GH_NumberSliderType.FloatingPoint, CInt(sldDigits.Value)))
    End Select

    Select Case cmbAccuracy.SelectedIndex
      Case 2
        numValue.Increment = 2
        numValue.Value = CDec(GH_NumberSlider.MungeNumber(numValue.Value, GH_NumberSlider.GH_NumberSliderType.OddNumbers, 0))
      Case 3
        numValue.Increment = 2
        numValue.Value = CDec(GH_NumberSlider.MungeNumber(numValue.Value, GH_NumberSlider.GH_NumberSliderType.EvenNumbers, 0))
    End Select
  End Sub
  Private Sub sldDigits_ValueChanged(ByVal sender As Object, ByVal e As Base.GH_SliderEventArgs) Handles sldDigits.ValueChanged
    m_changed = True

    If (cmbAccuracy.SelectedIndex = 0) Then
      Dim npoints As Integer = CInt(e.Value)
      numLower.DecimalPlaces = npoints
      numUpper.DecimalPlaces = npoints
      numValue.DecimalPlaces = npoints
      numLength.DecimalPlaces = npoints

      ' For example, 3 digits give the format "#0.000".
      sldValue.NumericFormat = "#0." + New String("0"c, npoints)
      sldValue.Refresh()
    Else
      numLower.DecimalPlaces = 0
      numUpper.DecimalPlaces = 0
      numValue.DecimalPlaces = 0
      numLength.DecimalPlaces = 0

      sldValue.NumericFormat = "#0"
      sldValue.Refresh()
    End If
  End Sub

  Private Sub numLower_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numLower.ValueChanged
    m_changed = True
    SetDomainValue(min:=numLower.Value)
  End Sub
  Private Sub numUpper_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numUpper.ValueChanged
    m_changed = True
    SetDomainValue(max:=numUpper.Value)
  End Sub
  Private Sub numLength_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numLength.ValueChanged
    m_changed = True
    ' The upper box's handler then runs SetDomainValue, which enforces the minimum gap and
    ' recomputes the length.
    numUpper.Value = numLower.Value + numLength.Value
  End Sub

  Private Sub numValue_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numValue.ValueChanged
    m_changed = True

    Dim type As GH_NumberSlider.GH_NumberSliderType = GH_NumberSlider.GH_NumberSliderType.FloatingPoint
    Dim digits As Integer = CInt(sldDigits.Value)

    Select Case cmbAccuracy.SelectedIndex
      Case 1 : type = GH_NumberSlider.GH_NumberSliderType.Integers
      Case 2 : type = GH_NumberSlider.GH_NumberSliderType.OddNumbers
      Case 3 : type = GH_NumberSlider.GH_NumberSliderType.EvenNumbers
    End Select

    ' The typed value is rounded to the current mode. Writing it back re-enters this handler once
    ' with a value that no longer changes.
    Dim val As Decimal = CDec(GH_NumberSlider.MungeNumber(numValue.Value, type, digits))
    If numValue.Value <> val Then numValue.Value = val

    ' A value outside the limits widens the domain instead of being clipped.
    If numValue.Value < numLower.Value Then numLower.Value = numValue.Value
    If numValue.Value > numUpper.Value Then numUpper.Value = numValue.Value

    ' The tolerance keeps this handler and sldValue_ValueChanged from bouncing near-equal values
    ' back and forth between the double slider and the decimal box.
    If Math.Abs(sldValue.Value - numValue.Value) > 1.0E-12 Then
      sldValue.Value = numValue.Value
    End If

    Me.Text = String.Format("{0}: {1}", m_owner.NickName, GH_NumberSlider.FormatNumber(numValue.Value, type, digits))

  End Sub
  Private Sub sldValue_ValueChanged(ByVal sender As Object, ByVal e As Base.GH_SliderEventArgs) Handles sldValue.ValueChanged
    m_changed = True
    If Math.Abs(sldValue.Value - numValue.Value) > 1.0E-12 Then
      numValue.Value = CDec(sldValue.Value)
    End If
  End Sub

  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
    If m_changed Then
      Try
        ' Undo is recorded before any property is changed, so it holds the old settings. Any
        ' failure while recording is swallowed, and the settings are still applied.
        m_owner.OnPingDocument().UndoUtil.RecordGenericObjectEvent("Slider settings", m_owner)
      Catch ex As Exception
      End Try

      Select Case cmbAccuracy.SelectedIndex
        Case 1 : m_owner.SliderType = GH_NumberSlider.GH_NumberSliderType.Integers
        Case 2 : m_owner.SliderType = GH_NumberSlider.GH_NumberSliderType.OddNumbers
        Case 3 : m_owner.SliderType = GH_NumberSlider.GH_NumberSliderType.EvenNumbers
        Case Else : m_owner.SliderType = GH_NumberSlider.GH_NumberSliderType.FloatingPoint
      End Select

      ' The slider type is set before the limits and value. The stored value is taken from the
      ' graphic slider, which the value box keeps in sync.
      m_owner(False) = CDbl(numLower.Value)
      m_owner.MaxValue(False) = CDbl(numUpper.Value)
      m_owner.SliderValue = sldValue.Value
      m_owner.Digits = CInt(sldDigits.Value)

    End If
  End Sub

End Class
End Namespace
