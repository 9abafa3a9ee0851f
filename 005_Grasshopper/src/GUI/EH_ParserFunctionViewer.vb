' A dialog that lists parser functions, one list view row per function registered through
' RegisterFunction; pressing Escape cancels it.
Namespace Grasshopper.GUI
  Partial Public Class EH_ParserFunctionViewer
    Inherits System.Windows.Forms.Form



    Private Sub EH_ParserFunctionViewer_Load(ByVal sender As Object, _
                                             ByVal e As System.EventArgs) _
                                             Handles Me.Load
      EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub

    Private Sub EH_ParserFunctionViewer_KeyDown(ByVal sender As Object, _
                                                ByVal e As System.Windows.Forms.KeyEventArgs) _
                                                Handles Me.KeyDown
      If e.KeyCode = Windows.Forms.Keys.Escape Then
        ' On a modally shown form, setting DialogResult closes it.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
      End If
    End Sub

    Public Sub RegisterFunction(ByVal nFunc As Grasshopper.Kernel.Expressions.IEH_ParserFunction)
      ' The first array entry becomes the item text and the later ones become subitems, so this
      ' order sets the column each value lands in.
      Dim lvi As New System.Windows.Forms.ListViewItem( _
      New String() {nFunc.FriendlyName, nFunc.Signature, nFunc.Description})
      Me.lstFunctions.Items.Add(lvi)
    End Sub


  End Class

End Namespace
