' Keeps three checkboxes in step with the shared GH_CompassWidget settings, in both directions. On
' load the boxes copy the current settings, then the form subscribes to the widget's change events
' so that changes made elsewhere refresh them. Handle destruction drops those subscriptions. Each
' box writes its setting back and redraws the canvas.
#If (Eto <> 1) Then
Imports System.Windows.Forms


Imports Grasshopper.GUI
Imports Grasshopper.GUI.Widgets
Imports Rhino

Namespace Grasshopper.GUI.SettingsControls
Public Class GH_CompassWidgetFrontEnd

  Private Sub GH_CompassWidgetFrontEnd_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    Me.WidgetVisibleChanged()
    Me.WidgetDisplayChanged()

    AddHandler GH_CompassWidget.WidgetVisibleChanged, AddressOf Me.WidgetVisibleChanged
    AddHandler GH_CompassWidget.WidgetDrawModeChanged, AddressOf Me.WidgetDisplayChanged
  End Sub

  ''' <summary>
  ''' The events are reached through the type, so the subscriptions outlive this form unless they
  ''' are removed here.
  ''' </summary>
  Private Sub GH_CompassWidgetFrontEnd_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
    RemoveHandler GH_CompassWidget.WidgetVisibleChanged, AddressOf Me.WidgetVisibleChanged
    RemoveHandler GH_CompassWidget.WidgetDrawModeChanged, AddressOf Me.WidgetDisplayChanged
  End Sub

  Private Sub WidgetVisibleChanged()
    Me.checkShow.Checked = GH_CompassWidget.SharedVisible
  End Sub

  Private Sub WidgetDisplayChanged()
    Me.checkDrawObjects.Checked = GH_CompassWidget.DrawObjects
    Me.checkDrawSelected.Checked = GH_CompassWidget.DrawSelectionOnly
    ' The selection-only box only matters while objects are drawn, so it is disabled otherwise but
    ' keeps its checked value.
    Me.checkDrawSelected.Enabled = Me.checkDrawObjects.Checked
  End Sub

  Private Sub checkShow_CheckedChanged(sender As Object, e As EventArgs) Handles checkShow.CheckedChanged
    GH_CompassWidget.SharedVisible = Me.checkShow.Checked
    Instances.RedrawCanvas()
  End Sub

  Private Sub checkDrawObjects_CheckedChanged(sender As Object, e As EventArgs) Handles checkDrawObjects.CheckedChanged
    GH_CompassWidget.DrawObjects = Me.checkDrawObjects.Checked
    Instances.RedrawCanvas()
    ' The same enabling rule as in WidgetDisplayChanged, applied immediately after the user's
    ' change.
    Me.checkDrawSelected.Enabled = Me.checkDrawObjects.Checked
  End Sub

  Private Sub checkDrawSelected_CheckedChanged(sender As Object, e As EventArgs) Handles checkDrawSelected.CheckedChanged
    GH_CompassWidget.DrawSelectionOnly = Me.checkDrawSelected.Checked
    Instances.RedrawCanvas()
  End Sub
End Class
End Namespace
#End If
