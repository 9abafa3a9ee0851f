' Form code that, on load, applies Grasshopper's text-rendering fix to the form's controls.
Imports Grasshopper.GUI
Namespace SurfaceComponents.MeshUtil
  Public Class RhMesherSettingsDialog

    Private Sub RhMesherSettingsdialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
      GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub
  End Class
End Namespace
