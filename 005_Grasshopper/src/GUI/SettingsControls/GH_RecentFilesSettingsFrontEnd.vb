' Binds a recent-files settings panel to the MRU server. On load it copies the visible-record
' limit into a digit scroller and the server's record count into a label, then subscribes to both
' change events, unsubscribing when the window handle is destroyed. Scroller edits write back to
' the visible-record limit, and two buttons remove missing files or, after confirmation, clear
' every record.
Imports Grasshopper.GUI.Base
Imports Grasshopper.GUI.MRU

Namespace Grasshopper.GUI.SettingsControls
Public Class GH_RecentFilesSettingsFrontEnd
  Private Sub GH_RecentFilesSettingsFrontEnd_Load(sender As Object, e As EventArgs) Handles Me.Load
    ' Current values are pushed before subscribing, so the controls are correct even if no change
    ' event ever fires.
    VisibleRecordCountChanged(GH_MRU_Server.VisibleRecords)
    MRURecordCountChanged(Instances.MruServer, Instances.MruServer.RecordCount)

    AddHandler GH_MRU_Server.VisibleRecordCountChanged, AddressOf VisibleRecordCountChanged
    AddHandler GH_MRU_Server.MRURecordCountChanged, AddressOf MRURecordCountChanged
  End Sub

  Private Sub GH_RecentFilesSettingsFrontEnd_HandleDestroyed(sender As Object, e As EventArgs) Handles Me.HandleDestroyed
    RemoveHandler GH_MRU_Server.VisibleRecordCountChanged, AddressOf VisibleRecordCountChanged
    RemoveHandler GH_MRU_Server.MRURecordCountChanged, AddressOf MRURecordCountChanged
  End Sub

  Private Sub VisibleRecordCountChanged(ByVal count As Integer)
    Me.RecentCount.Value = (CDec(count))
  End Sub
  Private Sub MRURecordCountChanged(ByVal server As GH_MRU_Server, ByVal count As Integer)
    ' The count event is raised on the type, not on one server, so only changes from the
    ' application's own server update the label.
    If (server Is Instances.MruServer) Then
      Me.InfoLabel.Text = String.Format("The MRU list currently contains {0} files", count)
    End If
  End Sub
  Private Sub RecentCount_ValueChanged(sender As Object, e As GH_DigitScrollerEventArgs) Handles RecentCount.ValueChanged
    ' CInt rounds half to even, so a scroller value of 4.5 becomes 4 and 5.5 becomes 6.
    GH_MRU_Server.VisibleRecords = CInt(e.Value)
  End Sub

  Private Sub RemoveMissingFiles_Click(sender As Object, e As EventArgs) Handles RemoveMissingFiles.Click
    Instances.MruServer.ClearMissingRecords()
  End Sub
  Private Sub RemoveAllFiles_Click(sender As Object, e As EventArgs) Handles RemoveAllFiles.Click
    Dim intention As String = "... you want to destroy the entire Recent Files database?" + System.Environment.NewLine + "This cannot be undone."
    Const caption As String = "Are you sure..."
    ' The third button, Cancel, is the default, so pressing Enter keeps the data. Only an explicit
    ' Yes clears the records.
    If MessageBox.Show(intention, caption, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button3) = DialogResult.Yes Then
      Instances.MruServer.Clear()
    End If
  End Sub
End Class
End Namespace
