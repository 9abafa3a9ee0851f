' Shows one entry per document, stacked in a panel, and closes the dialog once every entry reports
' it is saved; each entry's DocumentSaved event triggers a full rescan.
Imports System.Windows.Forms
Imports Grasshopper.Kernel

Namespace Grasshopper.GUI
Public Class GH_MultiDocSave

  Private Sub GH_MultiDocSave_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    GH_WindowsControlUtil.FixTextRenderingDefault(Controls)
  End Sub

  Public Sub AddDocument(doc As GH_Document)
    Dim entry = New GH_MultiSaveDocumentEntry With {
        .Document = doc,
        .Dock = DockStyle.Top
    }
    AddHandler entry.DocumentSaved, AddressOf DocumentSaved

    DocPanel.Controls.Add(entry)
    ' With top docking, index 0 docks last, so each new entry sits below earlier ones and entries
    ' read in the order added.
    DocPanel.Controls.SetChildIndex(entry, 0)
  End Sub

  Private Sub DocumentSaved(sender As Object, e As EventArgs)
    For Each c As Control In DocPanel.Controls
      Dim entry As GH_MultiSaveDocumentEntry = TryCast(c, GH_MultiSaveDocumentEntry)
      If (entry IsNot Nothing) Then
        ' One unsaved entry ends the check; other controls in the panel are skipped.
        If (entry.IsSaved = False) Then
          Return
        End If
      End If
    Next
    ' Closing goes through the button, so its own click handling runs.
    CloseButton.PerformClick()
  End Sub

End Class
End Namespace
