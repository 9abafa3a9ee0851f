' Dialog that hosts a panel editor: on load it adjusts text rendering, focuses the content box and
' hides its border; Escape or Cancel sets a Cancel result and Shift+Enter sets an OK result, which
' closes the form when shown modally.
Namespace Grasshopper.GUI
Public Class GH_PanelEditor
    Private Sub GH_NotesEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
        PanelEditor.ContentBox.Select()
        PanelEditor.BorderStyle = System.Windows.Forms.BorderStyle.None
    End Sub

    Private Sub GH_NotesEditor_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        Select Case e.KeyCode

            Case Keys.Escape, Keys.Cancel
                DialogResult = System.Windows.Forms.DialogResult.Cancel

            Case Keys.Enter
                ' Enter without Shift sets no result and leaves the dialog open.
                If (ModifierKeys And Keys.Shift) = Keys.Shift Then
                    DialogResult = System.Windows.Forms.DialogResult.OK
                End If

        End Select
    End Sub
End Class
End Namespace
