' When the dialog loads, applies the shared text-rendering default fix to its controls.
Namespace Grasshopper.GUI
Public Class GH_SimpleTextDialog

  Private Sub GH_ComponentListViewer_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
  End Sub
End Class
End Namespace
