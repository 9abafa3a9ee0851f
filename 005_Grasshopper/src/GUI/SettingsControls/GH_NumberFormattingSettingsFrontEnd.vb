' Keeps the number-formatting checkboxes and sliders in step with the CentralSettings formatting
' options in both directions. On load, the control copies the current settings into the controls,
' subscribes to the settings' FormattingChanged event, and only then turns on m_respond. While
' m_respond is true, each control's change handler writes its new value back to CentralSettings.
' When the handle is destroyed, the subscription is removed and write-back is turned off.
Imports Grasshopper.GUI.Base
Namespace Grasshopper.GUI.SettingsControls
Public Class GH_NumberFormattingSettingsFrontEnd
  ''' <summary>
  ''' Gates every write back to CentralSettings, so filling the controls from the settings does not
  ''' echo their values back.
  ''' </summary>
  Private m_respond As Boolean = False
  Public Sub New()
    InitializeComponent()
  End Sub

  Private Sub GH_NumberFormattingSettingsFrontEnd_Load(sender As Object, e As EventArgs) Handles Me.Load
    FormattingChanged()
    AddHandler CentralSettings.FormattingChanged, AddressOf FormattingChanged
    m_respond = True
  End Sub

  Private Sub GH_NumberFormattingSettingsFrontEnd_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
    ' Detaching stops settings changes from reaching a control whose handle no longer exists.
    RemoveHandler CentralSettings.FormattingChanged, AddressOf FormattingChanged
    m_respond = False
  End Sub

  Private Sub FormattingChanged()
    CheckInteger.Checked = CentralSettings.FormatMultiplesOfOne
    CheckPi.Checked = CentralSettings.FormatMultiplesOfPi

    SliderDecimals.Value = CentralSettings.FormatDecimalDigits
    SliderScientificDecimals.Value = CentralSettings.FormatENotationDigits
    ' The lower limit is shown on the slider with its sign flipped, so a limit of -5 appears as 5.
    SliderENotationLower.Value = -CentralSettings.FormatENotationLowerLimit
    SliderENotationUpper.Value = CentralSettings.FormatENotationUpperLimit
  End Sub

  Private Sub checkInteger_CheckedChanged(sender As Object, e As EventArgs) Handles CheckInteger.CheckedChanged
    If m_respond Then CentralSettings.FormatMultiplesOfOne = CheckInteger.Checked
  End Sub

  Private Sub checkPi_CheckedChanged(sender As Object, e As EventArgs) Handles CheckPi.CheckedChanged
    If m_respond Then CentralSettings.FormatMultiplesOfPi = CheckPi.Checked
  End Sub

  Private Sub sliderDecimals_ValueChanged(sender As Object, e As GH_SliderEventArgs) Handles SliderDecimals.ValueChanged
    If m_respond Then CentralSettings.FormatDecimalDigits = Convert.ToInt32(e.Value)
  End Sub

  Private Sub SliderScientificDecimals_ValueChanged(sender As Object, e As GH_SliderEventArgs) Handles SliderScientificDecimals.ValueChanged
    If m_respond Then CentralSettings.FormatENotationDigits = Convert.ToInt32(e.Value)
  End Sub

  Private Sub SliderENotationLower_ValueChanged(sender As Object, e As GH_SliderEventArgs) Handles SliderENotationLower.ValueChanged
    If m_respond Then CentralSettings.FormatENotationLowerLimit = -Convert.ToInt32(e.Value)
  End Sub

  Private Sub SliderENotationUpper_ValueChanged(sender As Object, e As GH_SliderEventArgs) Handles SliderENotationUpper.ValueChanged
    If m_respond Then CentralSettings.FormatENotationUpperLimit = Convert.ToInt32(e.Value)
  End Sub
End Class
End Namespace
