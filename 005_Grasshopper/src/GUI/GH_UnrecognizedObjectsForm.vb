' Lists the objects from a file that could not be recognized and offers to fetch their libraries.
' On load it sizes the columns, writes a summary built around the object count, and enables
' downloading only when Rhino allows internet access. The download click turns the rows into one
' item per library GUID and passes them to a modal download form.
Imports System.Text

Namespace Grasshopper.GUI
Partial Public Class GH_UnrecognizedObjectsForm

  Private Sub GH_UnrecognizedObjectsForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Load

    ' Close does not leave this handler, so the setup below still runs.
    If (ListView.Items.Count = 0) Then
      Me.Close()
    End If

    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)

    ' The Object column takes whatever width the other three leave, minus 10.
    ' If nothing is left, the Object column keeps its designer width.
    Dim objectWidth As Integer = ListView.Width - (ColumnLibrary.Width + ColumnVersion.Width + ColumnAuthor.Width + 10)
    If (objectWidth > 0) Then ColumnObject.Width = objectWidth

    Dim msg As New StringBuilder()

    ' Exactly one row gets singular wording.
    If (ListView.Items.Count = 1) Then
      msg.Append("This file contains 1 unknown object.")
    Else
      msg.Append(String.Format("This file contains {0} unknown objects.", ListView.Items.Count))
    End If

    msg.AppendLine()
    msg.AppendLine()
    msg.Append("Usually this means the file relies on one or more plug-ins which are not installed on this computer. ")
    msg.Append("We've tried to harvest as much information as possible about missing plug-ins, ")
    msg.Append("and you will have to install these before the file can open correctly.")
    msg.AppendLine()
    msg.AppendLine()
    msg.Append("If that fails, upgrading Grasshopper to a more recent version may also fix the problem.")

    InfoLabel.Text = msg.ToString()
    DownloadButton.Enabled = Rhino.RhinoApp.IsInternetAccessAllowed
  End Sub

  Private Sub YakDownload(ByVal sender As Object, ByVal e As EventArgs) Handles DownloadButton.Click
    Dim items As New Dictionary(Of Guid, GH_YakDownloadFormEto.MissingObjectItem)
    For Each lvi As ListViewItem In ListView.Items
      ' Columns are read by position: 1 is the name, 2 the version and 4 the GUID.
      Dim gid = lvi.SubItems(4).Text
      Dim libName = lvi.SubItems(1).Text
      Dim libVersion = lvi.SubItems(2).Text
      Dim id As Guid
      ' Rows whose GUID text does not parse are reported and skipped.
      If Not Guid.TryParse(gid, id) Then
        Dim exc = New Exception($"Library '{libName}' doesn't have a valid GUID ({gid})")
        Rhino.Runtime.HostUtils.ExceptionReport("Grasshopper Package Restore", exc)
        Continue For
      End If
      ' Only the first row per GUID is kept, so three objects from one library give one item.
      If Not items.ContainsKey(id) Then
        Dim item = New GH_YakDownloadFormEto.MissingObjectItem With
        {
          .Name = libName,
          .Version = libVersion,
          .Id = id
         }
        items(id) = item
      End If
    Next
    Dim form = New GH_YakDownloadFormEto(items.Values)
    GH_EtoUtil.CenterFormOnWindow(form, Me.ToEto(), True)
    ' The form is modal, so this handler returns only after the download form closes.
    form.ShowModal(Me.ToEto())
  End Sub
End Class
End Namespace
