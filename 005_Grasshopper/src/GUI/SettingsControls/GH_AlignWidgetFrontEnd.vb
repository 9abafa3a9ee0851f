' Keeps a checkbox in step with the align widget's shared visibility, reading it on load and on
' change events, and writing it back with a canvas redraw when the box is toggled.
Imports Grasshopper.GUI.Widgets

Namespace Grasshopper.GUI.SettingsControls
  Public Class GH_AlignWidgetFrontEnd

    Private Sub GH_AlignWidgetFrontEnd_Load(sender As Object, e As EventArgs) Handles Me.Load
      AlignVisibleChanged()
      AddHandler GH_AlignWidget.WidgetVisibleChanged, AddressOf AlignVisibleChanged
    End Sub

    Private Sub GH_AlignWidgetFrontEnd_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
      ' The event is shared, so a handler left attached would keep this control referenced after
      ' its handle is destroyed.
      RemoveHandler GH_AlignWidget.WidgetVisibleChanged, AddressOf AlignVisibleChanged
    End Sub

    Private Sub AlignVisibleChanged()
      checkShow.Checked = GH_AlignWidget.SharedVisible
    End Sub

    Private Sub checkShow_CheckedChanged(sender As Object, e As EventArgs) Handles checkShow.CheckedChanged
      GH_AlignWidget.SharedVisible = checkShow.Checked
      Instances.RedrawCanvas()
    End Sub

  End Class
End Namespace
