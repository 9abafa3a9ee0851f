' A dialog whose load handler applies the shared text-rendering fix to its controls; its add-user
' click handler does nothing.
Imports System
Imports System.Windows.Forms

Namespace Grasshopper.GUI
  Public Class GH_AppStoreTestDialog

    Private Sub GH_AppStoreTestDialog_Load(sender As Object, e As EventArgs) Handles MyBase.Load
      GH_WindowsControlUtil.FixTextRenderingDefault(MyBase.Controls)
    End Sub

    Private Sub btnAddUser_Click(sender As Object, e As EventArgs) Handles btnAddUser.Click

    End Sub

  End Class
End Namespace
