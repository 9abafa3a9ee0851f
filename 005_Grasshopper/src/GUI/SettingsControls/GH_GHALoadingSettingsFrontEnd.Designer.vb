Namespace Grasshopper.GUI.SettingsControls

  Partial Public Class GH_GHALoadingSettingsFrontEnd

    Private ReadOnly checkCompatibility As CheckBox
    Private ReadOnly toolTip As ToolTip

    Protected Overrides Sub Dispose(disposing As Boolean)

      If disposing Then
        toolTip?.Dispose()
      End If

      MyBase.Dispose(disposing)

    End Sub

  End Class

End Namespace
