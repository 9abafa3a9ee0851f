' Form holding separate tree views for undo and redo records, with text rendering adjusted when it
' loads.
Namespace Grasshopper.GUI
Public Class GH_UndoRecordBrowser

    Private Sub GH_UndoRecordBrowser_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Runs when the form loads and passes the form's Controls collection to the text-rendering
        ' helper.
        GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
    End Sub

    Public Sub LoadUndoRecords(ByVal server As Grasshopper.Kernel.Undo.GH_UndoServer)
        tvwUndo.CollapseAll()
        tvwRedo.CollapseAll()

    End Sub
End Class
End Namespace
