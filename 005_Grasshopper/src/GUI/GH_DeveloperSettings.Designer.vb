Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_DeveloperSettings
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GH_DeveloperSettings))
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.OkButton = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.grpLoadingSettings = New System.Windows.Forms.GroupBox()
        Me.lblCOFFInfo = New System.Windows.Forms.Label()
        Me.chkLoadCOFFImages = New System.Windows.Forms.CheckBox()
        Me.pnlSep = New System.Windows.Forms.Panel()
        Me.grpAssemblyFolders = New System.Windows.Forms.GroupBox()
        Me.pnlFolders = New System.Windows.Forms.Panel()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.AddFolderButton = New System.Windows.Forms.ToolStripButton()
        Me.ShowLoadFoldersButton = New System.Windows.Forms.ToolStripButton()
        Me.pnlButtons.SuspendLayout()
        Me.grpLoadingSettings.SuspendLayout()
        Me.grpAssemblyFolders.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.OkButton)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(5, 306)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.pnlButtons.Size = New System.Drawing.Size(577, 32)
        Me.pnlButtons.TabIndex = 0
        '
        'OkButton
        '
        Me.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OkButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.OkButton.Location = New System.Drawing.Point(417, 8)
        Me.OkButton.Name = "OkButton"
        Me.OkButton.Size = New System.Drawing.Size(80, 24)
        Me.OkButton.TabIndex = 1
        Me.OkButton.Text = "OK"
        Me.OkButton.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnCancel.Location = New System.Drawing.Point(497, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'grpLoadingSettings
        '
        Me.grpLoadingSettings.Controls.Add(Me.lblCOFFInfo)
        Me.grpLoadingSettings.Controls.Add(Me.chkLoadCOFFImages)
        Me.grpLoadingSettings.Dock = System.Windows.Forms.DockStyle.Top
        Me.grpLoadingSettings.Location = New System.Drawing.Point(5, 5)
        Me.grpLoadingSettings.Name = "grpLoadingSettings"
        Me.grpLoadingSettings.Padding = New System.Windows.Forms.Padding(8)
        Me.grpLoadingSettings.Size = New System.Drawing.Size(577, 90)
        Me.grpLoadingSettings.TabIndex = 1
        Me.grpLoadingSettings.TabStop = False
        Me.grpLoadingSettings.Text = "Assembly Loading"
        '
        'lblCOFFInfo
        '
        Me.lblCOFFInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblCOFFInfo.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.lblCOFFInfo.Location = New System.Drawing.Point(8, 53)
        Me.lblCOFFInfo.Name = "lblCOFFInfo"
        Me.lblCOFFInfo.Size = New System.Drawing.Size(561, 29)
        Me.lblCOFFInfo.TabIndex = 1
        Me.lblCOFFInfo.Text = resources.GetString("lblCOFFInfo.Text")
        '
        'chkLoadCOFFImages
        '
        Me.chkLoadCOFFImages.Checked = True
        Me.chkLoadCOFFImages.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkLoadCOFFImages.Dock = System.Windows.Forms.DockStyle.Top
        Me.chkLoadCOFFImages.Location = New System.Drawing.Point(8, 21)
        Me.chkLoadCOFFImages.Name = "chkLoadCOFFImages"
        Me.chkLoadCOFFImages.Size = New System.Drawing.Size(561, 32)
        Me.chkLoadCOFFImages.TabIndex = 0
        Me.chkLoadCOFFImages.Text = "Memory load *.GHA assemblies using COFF byte arrays"
        Me.chkLoadCOFFImages.UseVisualStyleBackColor = True
        '
        'pnlSep
        '
        Me.pnlSep.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSep.Location = New System.Drawing.Point(5, 95)
        Me.pnlSep.Name = "pnlSep"
        Me.pnlSep.Size = New System.Drawing.Size(577, 10)
        Me.pnlSep.TabIndex = 2
        '
        'grpAssemblyFolders
        '
        Me.grpAssemblyFolders.Controls.Add(Me.pnlFolders)
        Me.grpAssemblyFolders.Controls.Add(Me.ToolStrip1)
        Me.grpAssemblyFolders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpAssemblyFolders.Location = New System.Drawing.Point(5, 105)
        Me.grpAssemblyFolders.Margin = New System.Windows.Forms.Padding(5)
        Me.grpAssemblyFolders.Name = "grpAssemblyFolders"
        Me.grpAssemblyFolders.Padding = New System.Windows.Forms.Padding(8)
        Me.grpAssemblyFolders.Size = New System.Drawing.Size(577, 201)
        Me.grpAssemblyFolders.TabIndex = 3
        Me.grpAssemblyFolders.TabStop = False
        Me.grpAssemblyFolders.Text = "Library Folders"
        '
        'pnlFolders
        '
        Me.pnlFolders.AutoScroll = True
        Me.pnlFolders.BackColor = System.Drawing.SystemColors.Window
        Me.pnlFolders.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlFolders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlFolders.Location = New System.Drawing.Point(8, 48)
        Me.pnlFolders.Name = "pnlFolders"
        Me.pnlFolders.Size = New System.Drawing.Size(561, 145)
        Me.pnlFolders.TabIndex = 3
        '
        'ToolStrip1
        '
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AddFolderButton, Me.ShowLoadFoldersButton})
        Me.ToolStrip1.Location = New System.Drawing.Point(8, 21)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.ToolStrip1.Size = New System.Drawing.Size(561, 27)
        Me.ToolStrip1.TabIndex = 4
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'AddFolderButton
        '
        Me.AddFolderButton.Image = My.Resources.Res_GUI.Open_Toolbar_Active_20x20
        Me.AddFolderButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.AddFolderButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AddFolderButton.Name = "AddFolderButton"
        Me.AddFolderButton.Size = New System.Drawing.Size(89, 24)
        Me.AddFolderButton.Text = "Add Folder"
        '
        'ShowLoadFoldersButton
        '
        Me.ShowLoadFoldersButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ShowLoadFoldersButton.CheckOnClick = True
        Me.ShowLoadFoldersButton.Image = My.Resources.Res_GUI.LayoutInvisible_20x20
        Me.ShowLoadFoldersButton.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.ShowLoadFoldersButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ShowLoadFoldersButton.Name = "ShowLoadFoldersButton"
        Me.ShowLoadFoldersButton.Size = New System.Drawing.Size(97, 24)
        Me.ShowLoadFoldersButton.Text = "Valid Folders"
        Me.ShowLoadFoldersButton.ToolTipText = "View all folder that are actually loaded"
        '
        'GH_DeveloperSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(587, 343)
        Me.Controls.Add(Me.grpAssemblyFolders)
        Me.Controls.Add(Me.pnlSep)
        Me.Controls.Add(Me.grpLoadingSettings)
        Me.Controls.Add(Me.pnlButtons)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(995, 985)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(595, 284)
        Me.Name = "GH_DeveloperSettings"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Grasshopper Developer settings"
        Me.pnlButtons.ResumeLayout(False)
        Me.grpLoadingSettings.ResumeLayout(False)
        Me.grpAssemblyFolders.ResumeLayout(False)
        Me.grpAssemblyFolders.PerformLayout()
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents OkButton As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents grpLoadingSettings As System.Windows.Forms.GroupBox
    Friend WithEvents chkLoadCOFFImages As System.Windows.Forms.CheckBox
    Friend WithEvents lblCOFFInfo As System.Windows.Forms.Label
    Friend WithEvents pnlSep As System.Windows.Forms.Panel
    Friend WithEvents grpAssemblyFolders As System.Windows.Forms.GroupBox
    Friend WithEvents pnlFolders As System.Windows.Forms.Panel
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents AddFolderButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ShowLoadFoldersButton As System.Windows.Forms.ToolStripButton
End Class
End Namespace
