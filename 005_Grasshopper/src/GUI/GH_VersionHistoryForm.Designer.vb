Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_VersionHistoryForm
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
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.CopyHistory = New System.Windows.Forms.Button()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.panelContent = New System.Windows.Forms.Panel()
        Me.VersionBrowser = New System.Windows.Forms.WebBrowser()
        Me.pnlButtons.SuspendLayout()
        Me.panelContent.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.CopyHistory)
        Me.pnlButtons.Controls.Add(Me.btnClose)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(0, 478)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(2, 4, 2, 2)
        Me.pnlButtons.Size = New System.Drawing.Size(976, 34)
        Me.pnlButtons.TabIndex = 0
        '
        'CopyHistory
        '
        Me.CopyHistory.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.CopyHistory.Dock = System.Windows.Forms.DockStyle.Left
        Me.CopyHistory.Image = My.Resources.Res_MainMenu.SaveAs_20x20
        Me.CopyHistory.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.CopyHistory.Location = New System.Drawing.Point(2, 4)
        Me.CopyHistory.Name = "CopyHistory"
        Me.CopyHistory.Size = New System.Drawing.Size(124, 28)
        Me.CopyHistory.TabIndex = 1
        Me.CopyHistory.Text = "Copy to Clipboard"
        Me.CopyHistory.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CopyHistory.UseVisualStyleBackColor = True
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnClose.Location = New System.Drawing.Point(894, 4)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(80, 28)
        Me.btnClose.TabIndex = 0
        Me.btnClose.Text = "Close"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'panelContent
        '
        Me.panelContent.AutoScroll = True
        Me.panelContent.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.panelContent.Controls.Add(Me.VersionBrowser)
        Me.panelContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.panelContent.Location = New System.Drawing.Point(0, 0)
        Me.panelContent.Name = "panelContent"
        Me.panelContent.Size = New System.Drawing.Size(976, 478)
        Me.panelContent.TabIndex = 1
        '
        'VersionBrowser
        '
        Me.VersionBrowser.AllowWebBrowserDrop = False
        Me.VersionBrowser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.VersionBrowser.Location = New System.Drawing.Point(0, 0)
        Me.VersionBrowser.MinimumSize = New System.Drawing.Size(20, 20)
        Me.VersionBrowser.Name = "VersionBrowser"
        Me.VersionBrowser.Size = New System.Drawing.Size(976, 478)
        Me.VersionBrowser.TabIndex = 2
        Me.VersionBrowser.WebBrowserShortcutsEnabled = False
        '
        'GH_VersionHistoryForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(976, 512)
        Me.Controls.Add(Me.panelContent)
        Me.Controls.Add(Me.pnlButtons)
        Me.MaximizeBox = False
        Me.MaximumSize = New System.Drawing.Size(1000, 2000)
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(400, 200)
        Me.Name = "GH_VersionHistoryForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Grasshopper Version History"
        Me.pnlButtons.ResumeLayout(False)
        Me.panelContent.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents panelContent As System.Windows.Forms.Panel
    Friend WithEvents CopyHistory As System.Windows.Forms.Button
    Friend WithEvents VersionBrowser As System.Windows.Forms.WebBrowser
End Class
End Namespace
