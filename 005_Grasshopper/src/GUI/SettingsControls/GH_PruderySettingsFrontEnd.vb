Option Strict Off
Option Explicit On
Option Infer Off

Imports System.Windows.Forms
Imports System.Drawing

Imports Grasshopper
Imports Grasshopper.Kernel

Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI.SettingsControls
Public Class GH_PruderySettingsFrontEnd

  Private Sub GH_PruderySettingsFrontEnd_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    'If the front end does not have an assigned value, assign a default.
    If (CentralSettings.PruderyLevel = GH_PruderyFilter.Unset) Then CentralSettings.PruderyLevel = GH_PruderyFilter.Low

    'Set the front end value to match the central setting.
    PruderySlider.Value = CInt(CentralSettings.PruderyLevel)

    ' The display is brought in line before the handlers are attached, so setting the slider above
    ' does not write back to CentralSettings and the change event does not refresh the view twice.
    UpdateGui()

    'Attach event listeners
    AddHandler PruderySlider.ValueChanged, AddressOf PruderySlider_ValueChanged
    AddHandler CentralSettings.PruderyLevelChanged, AddressOf PruderyLevelChanged
  End Sub

  Private Sub GH_PruderySettingsFrontEnd_HandleDestroyed(sender As Object, e As EventArgs) Handles MyBase.HandleDestroyed
    'Remove event listeners
    RemoveHandler PruderySlider.ValueChanged, AddressOf PruderySlider_ValueChanged
    ' CentralSettings outlives this control, so without removal its event would keep calling into
    ' a destroyed control.
    RemoveHandler CentralSettings.PruderyLevelChanged, AddressOf PruderyLevelChanged
  End Sub

  '==
  ' Front end settings triggers.
  '===

  ''' <summary>
  ''' Is called when the Central Settings value for prudery updates.
  ''' </summary>
  Private Sub PruderyLevelChanged()
    UpdateGui()
    ' The ribbon is refreshed as well, because the level governs which content the interface
    ' shows.
    GH_ComponentServer.UpdateRibbonUI()
  End Sub

  ''' <summary>
  ''' Is called when the prudery level on the GUI updates.
  ''' </summary>
  Private Sub PruderySlider_ValueChanged(sender As Object, e As GH_SliderEventArgs)
    Try
      ' Any exception is swallowed here, so a failed conversion or assignment is not reported.
      CentralSettings.PruderyLevel = Convert.ToInt32(e.Value)
    Catch ex As Exception
      'Don't worry about it.
    End Try
  End Sub

  '==
  ' Form interactivity.
  '===

  ''' <summary>
  ''' Update the GUI based off of updated settings.
  ''' </summary>
  Private Sub UpdateGui()
    ' The slider value is the integer value of the level (range 0 to 4), so each named level below
    ' must stay within that range.
    Select Case CentralSettings.PruderyLevel
      Case GH_PruderyFilter.None
        PruderySlider.FormatMask = GH_PruderyFilter.None.ToString
        PruderyLabel.Text = "No filtering of explicit content whatsoever (think George Carlin and you get the idea)."
        PruderyIcon.Image = My.Resources.Res_GUI.Prudery_Lowest_24x24
      Case GH_PruderyFilter.Low
        PruderySlider.FormatMask = "Lenient"
        PruderyLabel.Text = "Overtly explicit content will not be shown in the Grasshopper interface."
        PruderyIcon.Image = My.Resources.Res_GUI.Prudery_Low_24x24
      Case GH_PruderyFilter.Medium
        PruderySlider.FormatMask = "Moderate"
        PruderyLabel.Text = "Content of an unsubtle nature will not be shown in the Grasshopper interface."
        PruderyIcon.Image = My.Resources.Res_GUI.Prudery_Medium_24x24
      Case GH_PruderyFilter.High
        PruderySlider.FormatMask = "Strict"
        PruderyLabel.Text = "Practically all ambiguous content will not be shown in the Grasshopper interface."
        PruderyIcon.Image = My.Resources.Res_GUI.Prudery_High_24x24
      Case GH_PruderyFilter.Total
        PruderySlider.FormatMask = "Total"
        PruderyLabel.Text = "Anything that could even remotely be interpreted as inappropriate will not be shown in the Grasshopper interface."
        PruderyIcon.Image = My.Resources.Res_GUI.Prudery_Highest_24x24
      ' Unset, or any value outside the five named levels, shows a warning.
      Case Else
        PruderySlider.FormatMask = GH_PruderyFilter.Unset.ToString
        PruderyLabel.Text = "Unset filter level, please adjust the slider."
        PruderyIcon.Image = My.Resources.Res_SignalIcons.Warning_24x24
    End Select

    PruderyIcon.Invalidate()
  End Sub

End Class
End Namespace
