' Confirmation dialog for deleting a user object; on load it adjusts its controls' text rendering,
' and SetMessage fills the label with a prompt naming the object.
Namespace Grasshopper.GUI
Public Class GH_UserObjectDeleteConfirmationDialog

    Private Sub GH_UserObjectDeleteConfirmationDialog_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub

    Public Sub SetMessage(objectName As String)
        ' The name appears in double quotes, and Environment.NewLine puts the undo hint on its own
        ' line.
        Dim message As String = "Are you sure you want to delete the """ + objectName + """ User Object? " + Environment.NewLine + "In order to undo this, you'll need to manually retrieve the object from the Recycle Bin."
        Me.lblMessage.Text = message
    End Sub

End Class
End Namespace
