' Keeps one checkbox in step with the message widget's shared visibility: it is filled and
' subscribed on load, unsubscribed when the handle is destroyed, and user toggles are written back
' before a canvas redraw.
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Widgets

Namespace Grasshopper.GUI.SettingsControls
Public Class GH_MessageWidgetFrontEnd
  Private Sub GH_MessageWidgetFrontEnd_Load(sender As Object, e As EventArgs) Handles Me.Load
    MessagesVisibleChanged()
    AddHandler GH_MessageWidget.WidgetVisibleChanged, AddressOf MessagesVisibleChanged
  End Sub

  Private Sub GH_MessageWidgetFrontEnd_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
    RemoveHandler GH_MessageWidget.WidgetVisibleChanged, AddressOf MessagesVisibleChanged
  End Sub

  Private Sub MessagesVisibleChanged()
    checkShow.Checked = GH_MessageWidget.SharedVisible
  End Sub

  Private Sub checkShow_CheckedChanged(sender As Object, e As EventArgs) Handles checkShow.CheckedChanged
    ' Setting SharedVisible presumably raises WidgetVisibleChanged, which sets the checkbox to the
    ' value it already holds.
    GH_MessageWidget.SharedVisible = Me.checkShow.Checked
    Instances.RedrawCanvas()
  End Sub
End Class
End Namespace
