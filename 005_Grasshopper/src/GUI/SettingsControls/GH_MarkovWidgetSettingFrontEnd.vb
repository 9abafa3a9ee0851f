' Keeps a settings panel in step with the shared Markov widget settings for visibility, dock
' corner and icon limit, in both directions. On load it copies the current values into the
' checkbox, combo box and slider, then subscribes to the widget's shared change events so outside
' changes update the controls. User edits write back to the widget's shared properties and redraw
' the canvas.
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.Widgets

Namespace Grasshopper.GUI.SettingsControls
Public Class GH_MarkovWidgetSettingFrontEnd

  Private Sub GH_MarkovWidgetSettingFrontEnd_Load(sender As Object, e As EventArgs) Handles Me.Load

    MarkovCornerChanged()
    MarkovVisibleChanged()
    MarkovIconLimitChanged()

    ' Controls are filled before subscribing, so they show current values even if no event ever
    ' fires.
    AddHandler GH_MarkovWidget.WidgetVisibleChanged, AddressOf MarkovVisibleChanged
    AddHandler GH_MarkovWidget.IconLimitChanged, AddressOf MarkovIconLimitChanged
    AddHandler GH_MarkovWidget.DockCornerChanged, AddressOf MarkovCornerChanged

  End Sub

  Private Sub GH_MarkovWidgetSettingFrontEnd_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed

    ' The shared events would otherwise keep referencing this control after its window is gone.
    RemoveHandler GH_MarkovWidget.WidgetVisibleChanged, AddressOf MarkovVisibleChanged
    RemoveHandler GH_MarkovWidget.IconLimitChanged, AddressOf MarkovIconLimitChanged
    RemoveHandler GH_MarkovWidget.DockCornerChanged, AddressOf MarkovCornerChanged

  End Sub

  Private Sub MarkovVisibleChanged()
    ' Changing Checked fires checkShow_CheckedChanged, which writes the same value back and
    ' redraws.
    checkShow.Checked = GH_MarkovWidget.SharedVisible
  End Sub

  Private Sub MarkovCornerChanged()
    ' Combo order must match comboboxDock_SelectedIndexChanged: TopLeft 0, TopRight 1, BottomLeft
    ' 2, BottomRight 3; any other dock value leaves the selection untouched.
    Select Case GH_MarkovWidget.DockCorner
      Case GH_MarkovWidgetDock.TopLeft
        Me.comboboxDock.SelectedIndex = 0
      Case GH_MarkovWidgetDock.TopRight
        Me.comboboxDock.SelectedIndex = 1
      Case GH_MarkovWidgetDock.BottomLeft
        Me.comboboxDock.SelectedIndex = 2
      Case GH_MarkovWidgetDock.BottomRight
        Me.comboboxDock.SelectedIndex = 3
    End Select
  End Sub

  Private Sub MarkovIconLimitChanged()
    sliderSuggestions.Value = GH_MarkovWidget.IconLimit
  End Sub

  Private Sub checkShow_CheckedChanged(sender As Object, e As EventArgs) Handles checkShow.CheckedChanged
    GH_MarkovWidget.SharedVisible = Me.checkShow.Checked
    Instances.RedrawCanvas()
  End Sub

  Private Sub comboboxDock_SelectedIndexChanged(sender As Object, e As EventArgs) Handles comboboxDock.SelectedIndexChanged
    ' An index outside 0 to 3, such as -1 for no selection, leaves the dock corner unchanged but
    ' still redraws.
    Select Case comboboxDock.SelectedIndex
      Case 0
        GH_MarkovWidget.DockCorner = GH_MarkovWidgetDock.TopLeft
      Case 1
        GH_MarkovWidget.DockCorner = GH_MarkovWidgetDock.TopRight
      Case 2
        GH_MarkovWidget.DockCorner = GH_MarkovWidgetDock.BottomLeft
      Case 3
        GH_MarkovWidget.DockCorner = GH_MarkovWidgetDock.BottomRight
    End Select
    Instances.RedrawCanvas()
  End Sub

  Private Sub sliderSuggestions_ValueChanged(sender As Object, e As GH_SliderEventArgs) Handles sliderSuggestions.ValueChanged
    ' IconLimit is an integer, so the slider value is converted before it is stored.
    GH_MarkovWidget.IconLimit = Convert.ToInt32(sliderSuggestions.Value)
    Instances.RedrawCanvas()
  End Sub
End Class
End Namespace
