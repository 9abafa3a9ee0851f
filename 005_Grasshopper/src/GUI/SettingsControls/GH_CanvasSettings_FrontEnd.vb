' Mirrors the radial-menu setting in an inverted checkbox, which is ticked when the legacy menu is
' in use. It follows the same pattern as the other settings controls: sync on load, then
' subscribe, and unsubscribe when the handle is destroyed. Toggling the box writes the negated
' value back to the setting.
Namespace Grasshopper.GUI.SettingsControls
Public Class GH_CanvasSettings_FrontEnd
#Region " EVENT HANDLERS "

  '------------------------------------------------------------------------------------
  Private Sub GH_CanvasSettings_FrontEnd_Load(sender As Object, e As EventArgs) _
                                 Handles MyBase.Load
    CanvasRadialMenuChanged()
    AddHandler CentralSettings.CanvasRadialMenuChanged, AddressOf CanvasRadialMenuChanged
  End Sub
  '------------------------------------------------------------------------------------
  Private Sub GH_CanvasSettings_FrontEnd_HandleDestroyed(sender As Object, e As EventArgs) _
                                                         Handles Me.HandleDestroyed
    RemoveHandler CentralSettings.CanvasRadialMenuChanged, AddressOf CanvasRadialMenuChanged
  End Sub
  '------------------------------------------------------------------------------------
  Private Sub checkLegacyMenu_CheckedChanged(sender As Object, e As EventArgs) _
                                             Handles checkLegacyMenu.CheckedChanged

    ' The box is inverted: ticked means CanvasRadialMenu is False, and unticked means True.
    CentralSettings.CanvasRadialMenu = Not checkLegacyMenu.Checked
  End Sub
  '------------------------------------------------------------------------------------
  Private Sub CanvasRadialMenuChanged()
    checkLegacyMenu.Checked = Not CentralSettings.CanvasRadialMenu
  End Sub
#End Region

End Class
End Namespace
