' Keeps a checkbox in sync, in both directions, with the shared setting for showing obsolete tags
' on the canvas. On load the checkbox takes the current value and then listens for changes to the
' setting. When the handle is destroyed it stops listening. Ticking the box writes the setting
' back and redraws the canvas.
Namespace Grasshopper.GUI.SettingsControls
Public Class GH_CanvasOverlaySettingsFrontEnd

#Region " EVENT HANDLERS "

  '------------------------------------------------------------------------------------
  Private Sub GH_CanvasOverlaySettingsFrontEnd_Load(sender As Object, e As EventArgs) _
                                                    Handles MyBase.Load
    ' Copy the value before subscribing, so the box is correct even if no change event ever fires.
    Canvas_ObsoleteTagsChanged()
    AddHandler CentralSettings.CanvasObsoleteTagsChanged, AddressOf Canvas_ObsoleteTagsChanged
  End Sub
  '------------------------------------------------------------------------------------
  Private Sub GH_CanvasOverlaySettingsFrontEnd_HandleDestroyed(sender As Object, e As EventArgs) _
                                                               Handles Me.HandleDestroyed
    ' Without this, the settings event would keep calling into a destroyed control.
    RemoveHandler CentralSettings.CanvasObsoleteTagsChanged, AddressOf Canvas_ObsoleteTagsChanged
  End Sub
  '------------------------------------------------------------------------------------
  Private Sub checkDisplayObsolete_CheckedChanged(sender As Object, e As EventArgs) _
                                                  Handles checkDisplayObsolete.CheckedChanged
    CentralSettings.CanvasObsoleteTags = checkDisplayObsolete.Checked
    ' The canvas is redrawn so that tags appear or disappear at once.
    Instances.InvalidateCanvas()
  End Sub
  '------------------------------------------------------------------------------------
  Private Sub Canvas_ObsoleteTagsChanged()
    ' WinForms raises CheckedChanged only when the value really changes, so writing it back
    ' through the handler stops after one round trip.
    checkDisplayObsolete.Checked = CentralSettings.CanvasObsoleteTags
  End Sub
#End Region

End Class
End Namespace
