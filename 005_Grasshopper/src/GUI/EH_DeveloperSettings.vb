' Edits developer settings in a modal dialog: a checkbox for the LoadCOFFImages flag and a panel
' of folder-browser rows for component library folders. Load reads the stored flag and fills the
' panel from EH_ComponentServer.AssemblyDirectories. The add button appends empty rows, and
' ColourFolderList restripes the panel after each change. Only the OK handler writes settings
' back.
Imports System.Collections.Generic
Imports Grasshopper.Kernel
Imports Grasshopper.Plugin

Namespace Grasshopper.GUI
Public Class EH_DeveloperSettings

    Private Sub EH_DeveloperSettings_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Call EH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)
        chkLoadCOFFImages.Checked = EH_InstanceServer.SettingsServer.GetValue("LoadCOFFImages", True)
        BuildFolderList()

    End Sub
    Private Sub EH_DeveloperSettings_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

        ' Escape closes the dialog as Cancel, which the settings command reports as a cancelled
        ' run.
        If e.KeyCode = Keys.Escape Then
            Me.DialogResult = Windows.Forms.DialogResult.Cancel
        End If

    End Sub
    Private Sub BuildFolderList()

        pnlFolders.Controls.Clear()
        Dim nFolders As List(Of String) = EH_ComponentServer.AssemblyDirectories

        For i As Integer = 0 To nFolders.Count - 1

            Dim rP As New EH_FolderPathBrowser
            rP.Dock = DockStyle.Top
            rP.Height = 18
            rP.Path = nFolders(i)
            rP.BrowseText = "Set a Grasshopper component library search path."
            ' The first directory row is read-only, and because btnOK_Click skips disabled rows it
            ' is never written to ComponentFolders.
            If i = 0 Then rP.Enabled = False
            pnlFolders.Controls.Add(rP)
            ' Index 0 is docked last, so each new row sits below the earlier ones and the panel
            ' shows folders in list order.
            pnlFolders.Controls.SetChildIndex(rP, 0)

        Next
        ColourFolderList()

    End Sub
    Private Sub ColourFolderList()

        For i As Integer = 0 To pnlFolders.Controls.Count - 1

            If i Mod 2 = 0 Then
                pnlFolders.Controls(i).BackColor = Color.FromArgb(240, 240, 240)
            Else
                pnlFolders.Controls(i).BackColor = Color.FromArgb(220, 220, 240)
            End If

        Next i

    End Sub
    Private Sub btnAddPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAddPath.Click

        Dim rP As New EH_FolderPathBrowser
        rP.Dock = DockStyle.Top
        rP.Height = 18
        rP.Path = ""
        rP.BrowseText = "Set a Grasshopper component library search path."
        pnlFolders.Controls.Add(rP)
        pnlFolders.Controls.SetChildIndex(rP, 0)
        ColourFolderList()

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        EH_InstanceServer.SettingsServer.SetValue("LoadCOFFImages", chkLoadCOFFImages.Checked)

        Dim nPath As String = String.Empty
        For Each oC As Control In pnlFolders.Controls

            Dim oFB As EH_FolderPathBrowser = oC
            If Not oFB.Enabled Then Continue For
            ' Rows are read from index 0, newest first, so rows shown as A then B give "B|A|",
            ' with a pipe after each entry; empty paths and folders missing on disk are dropped.
            If System.IO.Directory.Exists(oFB.Path) Then nPath = nPath & oFB.Path & "|"

        Next oC

        EH_InstanceServer.SettingsServer.SetValue("ComponentFolders", nPath)

    End Sub

End Class
End Namespace
