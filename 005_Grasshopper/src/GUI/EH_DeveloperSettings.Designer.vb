Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EH_DeveloperSettings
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EH_DeveloperSettings))
        Me.pnlButtons = New System.Windows.Forms.Panel
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.grpLoadingSettings = New System.Windows.Forms.GroupBox
        Me.lblCOFFInfo = New System.Windows.Forms.Label
        Me.chkLoadCOFFImages = New System.Windows.Forms.CheckBox
        Me.pnlSep = New System.Windows.Forms.Panel
        Me.grpAssemblyFolders = New System.Windows.Forms.GroupBox
        Me.pnlFolders = New System.Windows.Forms.Panel
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip
        Me.ToolStripLabel1 = New System.Windows.Forms.ToolStripLabel
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator
        Me.btnAddPath = New System.Windows.Forms.ToolStripButton
        Me.pnlButtons.SuspendLayout()
        Me.grpLoadingSettings.SuspendLayout()
        Me.grpAssemblyFolders.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnOK)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(5, 286)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.pnlButtons.Size = New System.Drawing.Size(582, 32)
        Me.pnlButtons.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(422, 8)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 24)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnCancel.Location = New System.Drawing.Point(502, 8)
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
        Me.grpLoadingSettings.Size = New System.Drawing.Size(582, 95)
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
        Me.lblCOFFInfo.Size = New System.Drawing.Size(566, 34)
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
        Me.chkLoadCOFFImages.Size = New System.Drawing.Size(566, 32)
        Me.chkLoadCOFFImages.TabIndex = 0
        Me.chkLoadCOFFImages.Text = "Memory load *.EHC assemblies using COFF byte arrays"
        Me.chkLoadCOFFImages.UseVisualStyleBackColor = True
        '
        'pnlSep
        '
        Me.pnlSep.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlSep.Location = New System.Drawing.Point(5, 100)
        Me.pnlSep.Name = "pnlSep"
        Me.pnlSep.Size = New System.Drawing.Size(582, 10)
        Me.pnlSep.TabIndex = 2
        '
        'grpAssemblyFolders
        '
        Me.grpAssemblyFolders.Controls.Add(Me.pnlFolders)
        Me.grpAssemblyFolders.Controls.Add(Me.ToolStrip1)
        Me.grpAssemblyFolders.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpAssemblyFolders.Location = New System.Drawing.Point(5, 110)
        Me.grpAssemblyFolders.Margin = New System.Windows.Forms.Padding(5)
        Me.grpAssemblyFolders.Name = "grpAssemblyFolders"
        Me.grpAssemblyFolders.Padding = New System.Windows.Forms.Padding(8)
        Me.grpAssemblyFolders.Size = New System.Drawing.Size(582, 176)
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
        Me.pnlFolders.Location = New System.Drawing.Point(8, 46)
        Me.pnlFolders.Name = "pnlFolders"
        Me.pnlFolders.Size = New System.Drawing.Size(566, 122)
        Me.pnlFolders.TabIndex = 3
        '
        'ToolStrip1
        '
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ToolStripLabel1, Me.ToolStripSeparator1, Me.btnAddPath})
        Me.ToolStrip1.Location = New System.Drawing.Point(8, 21)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.ToolStrip1.Size = New System.Drawing.Size(566, 25)
        Me.ToolStrip1.TabIndex = 4
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'ToolStripLabel1
        '
        Me.ToolStripLabel1.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.ToolStripLabel1.Name = "ToolStripLabel1"
        Me.ToolStripLabel1.Size = New System.Drawing.Size(150, 22)
        Me.ToolStripLabel1.Text = "Search paths for EHC libraries"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 25)
        '
        'btnAddPath
        '
        Me.btnAddPath.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.btnAddPath.Image = CType(resources.GetObject("btnAddPath.Image"), System.Drawing.Image)
        Me.btnAddPath.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnAddPath.Name = "btnAddPath"
        Me.btnAddPath.Size = New System.Drawing.Size(90, 22)
        Me.btnAddPath.Text = "Add search path"
        '
        'EH_DeveloperSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(592, 323)
        Me.Controls.Add(Me.grpAssemblyFolders)
        Me.Controls.Add(Me.pnlSep)
        Me.Controls.Add(Me.grpLoadingSettings)
        Me.Controls.Add(Me.pnlButtons)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(1000, 1000)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(600, 300)
        Me.Name = "EH_DeveloperSettings"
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
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents grpLoadingSettings As System.Windows.Forms.GroupBox
    Friend WithEvents chkLoadCOFFImages As System.Windows.Forms.CheckBox
    Friend WithEvents lblCOFFInfo As System.Windows.Forms.Label
    Friend WithEvents pnlSep As System.Windows.Forms.Panel
    Friend WithEvents grpAssemblyFolders As System.Windows.Forms.GroupBox
    Friend WithEvents pnlFolders As System.Windows.Forms.Panel
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents ToolStripLabel1 As System.Windows.Forms.ToolStripLabel
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnAddPath As System.Windows.Forms.ToolStripButton
End Class
End Namespace
