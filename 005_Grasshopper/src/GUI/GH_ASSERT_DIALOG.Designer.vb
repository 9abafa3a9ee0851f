Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_ASSERT_DIALOG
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
        Me.pnlControls = New System.Windows.Forms.Panel()
        Me.chkIgnore = New System.Windows.Forms.CheckBox()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.pnlMessage = New System.Windows.Forms.Panel()
        Me.lblMessage = New System.Windows.Forms.Label()
        Me.pnlIconWarning = New System.Windows.Forms.Panel()
        Me.pnlIconError = New System.Windows.Forms.Panel()
        Me.lblStackInfo = New System.Windows.Forms.Label()
        Me.lstStack = New System.Windows.Forms.ListView()
        Me.colMethod = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.colFile = CType(New System.Windows.Forms.ColumnHeader(), System.Windows.Forms.ColumnHeader)
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.pnlControls.SuspendLayout
        Me.pnlMessage.SuspendLayout
        Me.Panel1.SuspendLayout
        Me.SuspendLayout
        '
        'pnlControls
        '
        Me.pnlControls.Controls.Add(Me.chkIgnore)
        Me.pnlControls.Controls.Add(Me.btnOK)
        Me.pnlControls.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlControls.Location = New System.Drawing.Point(5, 337)
        Me.pnlControls.Name = "pnlControls"
        Me.pnlControls.Padding = New System.Windows.Forms.Padding(5, 8, 0, 0)
        Me.pnlControls.Size = New System.Drawing.Size(751, 32)
        Me.pnlControls.TabIndex = 0
        '
        'chkIgnore
        '
        Me.chkIgnore.AutoSize = true
        Me.chkIgnore.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkIgnore.Location = New System.Drawing.Point(5, 8)
        Me.chkIgnore.Margin = New System.Windows.Forms.Padding(0)
        Me.chkIgnore.Name = "chkIgnore"
        Me.chkIgnore.Size = New System.Drawing.Size(666, 24)
        Me.chkIgnore.TabIndex = 1
        Me.chkIgnore.Text = "Do not show this message again"
        Me.chkIgnore.UseVisualStyleBackColor = true
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(671, 8)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 24)
        Me.btnOK.TabIndex = 0
        Me.btnOK.Text = "Close"
        Me.btnOK.UseVisualStyleBackColor = true
        '
        'pnlMessage
        '
        Me.pnlMessage.Controls.Add(Me.lblMessage)
        Me.pnlMessage.Controls.Add(Me.pnlIconWarning)
        Me.pnlMessage.Controls.Add(Me.pnlIconError)
        Me.pnlMessage.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlMessage.Location = New System.Drawing.Point(5, 5)
        Me.pnlMessage.Name = "pnlMessage"
        Me.pnlMessage.Size = New System.Drawing.Size(751, 50)
        Me.pnlMessage.TabIndex = 1
        '
        'lblMessage
        '
        Me.lblMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblMessage.Location = New System.Drawing.Point(40, 0)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(671, 50)
        Me.lblMessage.TabIndex = 1
        Me.lblMessage.Text = "Assert message"
        '
        'pnlIconWarning
        '
        Me.pnlIconWarning.BackgroundImage = My.Resources.Res_SignalIcons.Warning_40x40
        Me.pnlIconWarning.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.pnlIconWarning.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlIconWarning.Location = New System.Drawing.Point(711, 0)
        Me.pnlIconWarning.Name = "pnlIconWarning"
        Me.pnlIconWarning.Size = New System.Drawing.Size(40, 50)
        Me.pnlIconWarning.TabIndex = 2
        '
        'pnlIconError
        '
        Me.pnlIconError.BackgroundImage = My.Resources.Res_SignalIcons.Error_40x40
        Me.pnlIconError.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.pnlIconError.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlIconError.Location = New System.Drawing.Point(0, 0)
        Me.pnlIconError.Name = "pnlIconError"
        Me.pnlIconError.Size = New System.Drawing.Size(40, 50)
        Me.pnlIconError.TabIndex = 0
        '
        'lblStackInfo
        '
        Me.lblStackInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblStackInfo.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.lblStackInfo.Location = New System.Drawing.Point(0, 0)
        Me.lblStackInfo.Name = "lblStackInfo"
        Me.lblStackInfo.Size = New System.Drawing.Size(673, 26)
        Me.lblStackInfo.TabIndex = 4
        Me.lblStackInfo.Text = "Breakpoint call stack information:"
        Me.lblStackInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lstStack
        '
        Me.lstStack.BackColor = System.Drawing.SystemColors.Window
        Me.lstStack.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lstStack.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colMethod, Me.colFile})
        Me.lstStack.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstStack.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0,Byte))
        Me.lstStack.FullRowSelect = true
        Me.lstStack.GridLines = true
        Me.lstStack.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable
        Me.lstStack.Location = New System.Drawing.Point(5, 81)
        Me.lstStack.MultiSelect = false
        Me.lstStack.Name = "lstStack"
        Me.lstStack.Size = New System.Drawing.Size(751, 256)
        Me.lstStack.TabIndex = 5
        Me.lstStack.UseCompatibleStateImageBehavior = false
        Me.lstStack.View = System.Windows.Forms.View.Details
        '
        'colMethod
        '
        Me.colMethod.Text = "Method"
        Me.colMethod.Width = 230
        '
        'colFile
        '
        Me.colFile.Text = "File"
        Me.colFile.Width = 450
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lblStackInfo)
        Me.Panel1.Controls.Add(Me.lblVersion)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(5, 55)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(751, 26)
        Me.Panel1.TabIndex = 6
        '
        'lblVersion
        '
        Me.lblVersion.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblVersion.ForeColor = System.Drawing.SystemColors.AppWorkspace
        Me.lblVersion.Location = New System.Drawing.Point(673, 0)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(78, 26)
        Me.lblVersion.TabIndex = 5
        Me.lblVersion.Text = "<version>"
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'GH_ASSERT_DIALOG
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6!, 13!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(761, 374)
        Me.Controls.Add(Me.lstStack)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.pnlMessage)
        Me.Controls.Add(Me.pnlControls)
        Me.KeyPreview = true
        Me.MaximizeBox = false
        Me.MinimizeBox = false
        Me.MinimumSize = New System.Drawing.Size(300, 200)
        Me.Name = "GH_ASSERT_DIALOG"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowIcon = false
        Me.ShowInTaskbar = false
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Grasshopper breakpoint"
        Me.pnlControls.ResumeLayout(false)
        Me.pnlControls.PerformLayout
        Me.pnlMessage.ResumeLayout(false)
        Me.Panel1.ResumeLayout(false)
        Me.ResumeLayout(false)

End Sub
    Friend WithEvents pnlControls As System.Windows.Forms.Panel
    Friend WithEvents btnOK As Button
    Friend WithEvents pnlMessage As Panel
    Friend WithEvents pnlIconError As Panel
    Friend WithEvents lblMessage As Label
    Friend WithEvents lblStackInfo As Label
    Friend WithEvents lstStack As ListView
    Friend WithEvents colMethod As ColumnHeader
    Friend WithEvents colFile As ColumnHeader
    Friend WithEvents chkIgnore As CheckBox
    Friend WithEvents pnlIconWarning As Panel
    Friend WithEvents Panel1 As Panel
    Friend WithEvents lblVersion As Label
End Class
End Namespace
