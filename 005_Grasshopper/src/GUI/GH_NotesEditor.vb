' Implements the keyboard and startup behaviour of a notes dialog: on load it fixes text
' rendering, focuses the notes box and enlarges its font, while Escape cancels and Shift+Enter
' accepts.
Imports System.Windows.Forms

Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Partial Public Class GH_NotesEditor

  Private Sub GH_NotesEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)

    txtNotes.Select()
    txtNotes.Font = GH_FontServer.Large
  End Sub

  Private Sub GH_NotesEditor_KeyDown(ByVal sender As System.Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
    Select Case e.KeyCode
      Case Keys.Cancel, Keys.Escape
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel

      Case Keys.Return, Keys.Enter
        ' Plain Enter leaves the dialog open; only Shift+Enter sets OK, which closes a modally
        ' shown form.
        If (ModifierKeys And Keys.Shift) = Keys.Shift Then
          Me.DialogResult = System.Windows.Forms.DialogResult.OK
        End If

    End Select
  End Sub
End Class
End Namespace
