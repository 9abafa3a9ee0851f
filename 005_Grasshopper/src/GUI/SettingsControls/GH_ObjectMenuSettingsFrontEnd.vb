' Keeps a checkbox and the shared cascade-menu setting in two-way sync. On load it subscribes to
' the setting's change event and pulls the current value into the box, ticking the box writes it
' back, and disposal unsubscribes.
Namespace Grasshopper.GUI.SettingsControls
Public Class GH_ObjectMenuSettingsFrontEnd
  Private Sub GH_ObjectMenuSettingsFrontEnd_Load(sender As Object, e As EventArgs) Handles Me.Load
    AddHandler CentralSettings.ComponentCascadeMenusChanged, AddressOf ComponentCascadeMenuChanged
    ComponentCascadeMenuChanged()
  End Sub
  Private Sub GH_ObjectMenuSettingsFrontEnd_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
    ' Unsubscribing on disposal stops the shared settings event from holding a reference to this
    ' control and updating it after it is gone.
    RemoveHandler CentralSettings.ComponentCascadeMenusChanged, AddressOf ComponentCascadeMenuChanged
  End Sub
  Private Sub checkShowParameterSubMenu_CheckedChanged(sender As Object, e As EventArgs) Handles checkShowParameterSubMenu.CheckedChanged
    CentralSettings.ComponentCascadeMenus = Me.checkShowParameterSubMenu.Checked
  End Sub
  Private Sub ComponentCascadeMenuChanged()
    Me.checkShowParameterSubMenu.Checked = CentralSettings.ComponentCascadeMenus
  End Sub
End Class
End Namespace
