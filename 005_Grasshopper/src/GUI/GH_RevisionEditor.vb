' Sets up text rendering for the child controls on load and turns Escape into a Cancel result.
Namespace Grasshopper.GUI
Public Class GH_RevisionEditor
  Private Sub GH_RevisionEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
  End Sub

  Private Sub GH_RevisionEditor_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
    If (e.KeyCode = Windows.Forms.Keys.Escape) Then
      ' Setting DialogResult on a modally shown form closes it.
      Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End If
  End Sub
End Class
End Namespace
