' Provides a settings dialog for whether COFF images are loaded and which custom folders are
' searched for component libraries. A panel shows one path row per folder and switches between two
' views. The editable view lists the custom folders. The read-only view lists the folders in
' Folders.AssemblyFolders as disabled rows. Edits are written to Folders.CustomAssemblyFolders
' before switching to the read-only view and again when OK is pressed, so changes survive a view
' switch.
Imports Grasshopper.Kernel
Imports Grasshopper.Kernel.Special

Imports System.ComponentModel

Namespace Grasshopper.GUI
Public Class GH_DeveloperSettings

  Private Sub GH_DeveloperSettings_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    GH_WindowsControlUtil.FixTextRenderingDefault(Me.Controls)

    ToolStrip1.ImageScalingSize = New Size(Global_Proc.UiAdjust(32), Global_Proc.UiAdjust(32))

    ' If no value has been stored yet, the checkbox starts checked.
    chkLoadCOFFImages.Checked = Instances.Settings.GetValue("Assemblies:COFF", True)

    LoadCustomFolders()

  End Sub

  Private Sub GH_DeveloperSettings_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
    If e.KeyCode = Keys.Escape Then
      Me.DialogResult = DialogResult.Cancel
    End If
  End Sub

  Private Sub SaveCustomFolders()

    Dim lstFolder As New List(Of String)

    ' Only enabled rows are kept. The disabled rows of the read-only view are therefore never
    ' stored as custom folders.
    For Each ctrl As Control In pnlFolders.Controls
      If (ctrl.Enabled) Then
        Dim fld As GH_FolderPathBrowser = ctrl

        lstFolder.Add(fld.Path)
      End If
    Next

    ' Child index 0 holds the bottom row, so reverse to store rows in screen order.
    lstFolder.Reverse()
    Folders.CustomAssemblyFolders = lstFolder

  End Sub
  Private Sub LoadCustomFolders()

    pnlFolders.Controls.Clear()

    Dim lst As List(Of String) = Folders.CustomAssemblyFolders

    For i As Integer = 0 To lst.Count - 1
      Dim fld As New GH_FolderPathBrowser
      fld.Dock = DockStyle.Top
      fld.Height = Global_Proc.UiAdjust(20)
      fld.Path = lst(i)
      fld.BrowseText = "Set a Grasshopper component library search path."

      pnlFolders.Controls.Add(fld)
      ' Each new row is moved to child index 0. The last folder ends up at index 0, the bottom
      ' row, so the rows appear in list order.
      pnlFolders.Controls.SetChildIndex(fld, 0)
    Next

    ColourFolderList()
  End Sub
  Private Sub LoadValidFolders()

    pnlFolders.Controls.Clear()

    Dim lst As List(Of GH_AssemblyFolderInfo) = Folders.AssemblyFolders

    For i As Integer = 0 To lst.Count - 1
      Dim fld As New GH_FolderPathBrowser
      fld.Dock = DockStyle.Top
      fld.Height = Global_Proc.UiAdjust(20)
      fld.Path = lst(i).Folder
      fld.BrowseText = String.Empty
      fld.Enabled = False

      pnlFolders.Controls.Add(fld)
      pnlFolders.Controls.SetChildIndex(fld, 0)
    Next

    ColourFolderList()
  End Sub

  Private Sub ColourFolderList()

    For i As Integer = 0 To pnlFolders.Controls.Count - 1
      ' This test is true for even indices: -2 Mod 2 is 0, but -3 Mod 2 is -1. Rows 0, 2 and 4 get
      ' grey and rows 1, 3 and 5 get blue.
      If (-i Mod 2 = 0) Then
        pnlFolders.Controls(i).BackColor = Color.FromArgb(240, 240, 240)
      Else
        pnlFolders.Controls(i).BackColor = Color.FromArgb(220, 220, 240)
      End If
    Next

  End Sub

  Private Sub AddFolderButton_Click(sender As Object, e As EventArgs) Handles AddFolderButton.Click

    ' While the read-only view is showing, new rows must not be added, so the button is disabled
    ' instead.
    If (ShowLoadFoldersButton.Checked) Then
      AddFolderButton.Enabled = False
      Exit Sub
    End If

    Dim fld As New GH_FolderPathBrowser
    fld.Dock = DockStyle.Top
    fld.Height = Global_Proc.UiAdjust(20)
    fld.Path = ""
    fld.BrowseText = "Set a Grasshopper component library search path."

    pnlFolders.Controls.Add(fld)
    pnlFolders.Controls.SetChildIndex(fld, 0)
    ColourFolderList()
  End Sub

  Private Sub OkButton_Click(sender As Object, e As EventArgs) Handles OkButton.Click
    Instances.Settings.SetValue("Assemblies:COFF", chkLoadCOFFImages.Checked)
    ' In the read-only view the custom folders were already saved when the view was switched, and
    ' the panel now holds only disabled rows.
    If (Not ShowLoadFoldersButton.Checked) Then
      SaveCustomFolders()
    End If
  End Sub

  Private Sub ShowLoadFoldersButton_CheckedChanged(sender As Object, e As EventArgs) Handles ShowLoadFoldersButton.CheckedChanged
    If (ShowLoadFoldersButton.Checked) Then
      ShowLoadFoldersButton.Image = My.Resources.Res_GUI.LayoutVisible_20x20
      AddFolderButton.Enabled = False
      ' Saving must happen before LoadValidFolders clears the panel, or unsaved edits would be
      ' lost. LoadCustomFolders later restores them from the saved list.
      SaveCustomFolders()
      LoadValidFolders()
    Else
      ShowLoadFoldersButton.Image = My.Resources.Res_GUI.LayoutInvisible_20x20
      AddFolderButton.Enabled = True
      LoadCustomFolders()
    End If
  End Sub

End Class
End Namespace
