' Shows a modal notice that a file will be saved under a new name because *.wrm is unsupported,
' and returns the user's DialogResult.
Namespace Grasshopper.GUI
Public Class EH_WrmFormatNoSupportDialog

    ''' <summary>
    ''' Runs on load, so text rendering is fixed and the form is centred on the editor before it
    ''' becomes visible.
    ''' </summary>
    Private Sub EH_WrmFormatNoSupportDialog_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        EH_WindowsControlUtil.FixTextRenderingDefault(Controls)
        EH_WindowsFormUtil.CenterFormOnEditor(Me, True)

    End Sub

    Public Shared Function ShowWarningDialog(ByVal new_file_path As String) As DialogResult

        Dim ins As New EH_WrmFormatNoSupportDialog
        ' Only the file name part of the path goes into the message, so the folder is never shown.
        ins.lblMessage.Text = String.Format("Your file will be saved as ""{0}"" ", IO.Path.GetFileName(new_file_path)) & _
                                "as the *.wrm format is no longer supported." & lf & lf & _
                                "You will not lose any data."
        Return ins.ShowDialog()

    End Function

End Class
End Namespace
