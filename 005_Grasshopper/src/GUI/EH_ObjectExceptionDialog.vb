' Passes the dialog's controls to EH_WindowsControlUtil.FixTextRenderingDefault once, when the
' form loads.
Namespace Grasshopper.GUI
Partial Public Class EH_ObjectExceptionDialog
    Private Sub EH_ObjectExceptionDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Call EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub
End Class
End Namespace
