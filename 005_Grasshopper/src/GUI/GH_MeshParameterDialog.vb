' On load, hands the dialog's controls to the shared text-rendering default fix.
Namespace Grasshopper.GUI

  Class GH_MeshParameterDialog

    Private Sub GH_MeshParameterDialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
      GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub
  End Class
End Namespace
