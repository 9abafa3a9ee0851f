Namespace Grasshopper.GUI
Partial Public Class GH_ObjectExceptionDialog

  Public Sub New()

    ' This call is required by the Windows Form Designer.
    InitializeComponent()

    ' Add any initialization after the InitializeComponent() call.

  End Sub

  Private Sub GH_ObjectExceptionDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    ' Runs at load, once InitializeComponent has created every control.
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)

  End Sub
End Class
End Namespace
