' Keeps four ribbon checkboxes in two-way sync with the matching CentralSettings values. On load,
' each checkbox is set from its current setting. Handlers are then attached so that setting
' changes made elsewhere update the boxes, and they are detached when the control's handle is
' destroyed. Ticking a box writes its state back to the setting, and the three display options
' also re-layout and repaint the document editor's ribbon.
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI.SettingsControls
Public Class GH_RibbonSettingsFrontEnd

  Private Sub GH_RibbonSettingsFrontEnd_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

    ' The current values are read before subscribing, so the boxes start out correct even if no
    ' change event ever fires.
    IgnoreDropDownChanged()
    DrawSeparatorsChanged()
    ShowRibbonChanged()
    DrawIconsChanged()

    AddHandler CentralSettings.RibbonVisibleChanged, AddressOf ShowRibbonChanged
    AddHandler CentralSettings.RibbonAllIconsChanged, AddressOf IgnoreDropDownChanged
    AddHandler CentralSettings.RibbonSeparatorsChanged, AddressOf DrawSeparatorsChanged
    AddHandler CentralSettings.RibbonDrawTabIconsChanged, AddressOf DrawIconsChanged
  End Sub
  Private Sub GH_RibbonSettingsFrontEnd_HandleDestroyed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.HandleDestroyed
    ' Detaching from the shared settings events stops them from calling into this control once its
    ' window is gone.
    RemoveHandler CentralSettings.RibbonVisibleChanged, AddressOf ShowRibbonChanged
    RemoveHandler CentralSettings.RibbonAllIconsChanged, AddressOf IgnoreDropDownChanged
    RemoveHandler CentralSettings.RibbonSeparatorsChanged, AddressOf DrawSeparatorsChanged
    RemoveHandler CentralSettings.RibbonDrawTabIconsChanged, AddressOf DrawIconsChanged
  End Sub

  ''' <summary>
  ''' Each sync method only copies the setting into its checkbox; if the state differs, WinForms
  ''' raises CheckedChanged, whose handler writes the same value back.
  ''' </summary>
  Private Sub ShowRibbonChanged()
    checkShowRibbon.Checked = CentralSettings.RibbonVisible
  End Sub
  Private Sub IgnoreDropDownChanged()
    checkShowAll.Checked = CentralSettings.RibbonShowObscure
  End Sub
  Private Sub DrawSeparatorsChanged()
    checkShowSeparators.Checked = CentralSettings.RibbonSeparators
  End Sub
  Private Sub DrawIconsChanged()
    CheckShowIcons.Checked = CentralSettings.RibbonDrawTabIcons
  End Sub

  Private Sub checkShowRibbon_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles checkShowRibbon.CheckedChanged
    CentralSettings.RibbonVisible = checkShowRibbon.Checked
  End Sub
  Private Sub checkShowAll_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles checkShowAll.CheckedChanged
    CentralSettings.RibbonShowObscure = checkShowAll.Checked
    ' The layout is recomputed before Refresh so the repaint shows the new setting rather than the
    ' old arrangement.
    Instances.DocumentEditor.Ribbon.LayoutRibbon()
    Instances.DocumentEditor.Ribbon.Refresh()
  End Sub
  Private Sub checkShowSeparators_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles checkShowSeparators.CheckedChanged
    CentralSettings.RibbonSeparators = checkShowSeparators.Checked
    Instances.DocumentEditor.Ribbon.LayoutRibbon()
    Instances.DocumentEditor.Ribbon.Refresh()
  End Sub

  Private Sub checkShowIcons_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckShowIcons.CheckedChanged
    CentralSettings.RibbonDrawTabIcons = CheckShowIcons.Checked
    Instances.DocumentEditor.Ribbon.LayoutRibbon()
    Instances.DocumentEditor.Ribbon.Refresh()
  End Sub
End Class
End Namespace
