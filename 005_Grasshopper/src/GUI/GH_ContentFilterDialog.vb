' Runs the shared text-rendering fix over every dialog control when the dialog loads.
Namespace Grasshopper.GUI
Partial Public Class GH_ContentFilterDialog


  Private Sub GH_ContentFilterDialog_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
  End Sub
End Class
End Namespace
