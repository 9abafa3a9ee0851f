Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EH_FileDragDropOptions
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
        Me.components = New System.ComponentModel.Container()
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.tblOptions = New System.Windows.Forms.TableLayoutPanel()
        Me.optExamine = New System.Windows.Forms.RadioButton()
        Me.optReference = New System.Windows.Forms.RadioButton()
        Me.optMerge = New System.Windows.Forms.RadioButton()
        Me.optOpen = New System.Windows.Forms.RadioButton()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlButtons.SuspendLayout()
        Me.tblOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnOK)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(5, 108)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.pnlButtons.Size = New System.Drawing.Size(164, 32)
        Me.pnlButtons.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(14, 8)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(75, 24)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnCancel.Location = New System.Drawing.Point(89, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(75, 24)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'tblOptions
        '
        Me.tblOptions.ColumnCount = 1
        Me.tblOptions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblOptions.Controls.Add(Me.optExamine, 0, 3)
        Me.tblOptions.Controls.Add(Me.optReference, 0, 2)
        Me.tblOptions.Controls.Add(Me.optMerge, 0, 1)
        Me.tblOptions.Controls.Add(Me.optOpen, 0, 0)
        Me.tblOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblOptions.Location = New System.Drawing.Point(5, 5)
        Me.tblOptions.Name = "tblOptions"
        Me.tblOptions.RowCount = 4
        Me.tblOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tblOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tblOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tblOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tblOptions.Size = New System.Drawing.Size(164, 103)
        Me.tblOptions.TabIndex = 1
        '
        'optExamine
        '
        Me.optExamine.AutoSize = True
        Me.optExamine.Dock = System.Windows.Forms.DockStyle.Fill
        Me.optExamine.Location = New System.Drawing.Point(3, 78)
        Me.optExamine.Name = "optExamine"
        Me.optExamine.Size = New System.Drawing.Size(158, 22)
        Me.optExamine.TabIndex = 3
        Me.optExamine.Text = "Examine file"
        Me.ToolTip.SetToolTip(Me.optExamine, "Open the file, but do not attempt to solve it")
        Me.optExamine.UseVisualStyleBackColor = True
        '
        'optReference
        '
        Me.optReference.AutoSize = True
        Me.optReference.Dock = System.Windows.Forms.DockStyle.Fill
        Me.optReference.Enabled = False
        Me.optReference.Location = New System.Drawing.Point(3, 53)
        Me.optReference.Name = "optReference"
        Me.optReference.Size = New System.Drawing.Size(158, 19)
        Me.optReference.TabIndex = 2
        Me.optReference.Text = "Reference file"
        Me.optReference.UseVisualStyleBackColor = True
        '
        'optMerge
        '
        Me.optMerge.AutoSize = True
        Me.optMerge.Dock = System.Windows.Forms.DockStyle.Fill
        Me.optMerge.Location = New System.Drawing.Point(3, 28)
        Me.optMerge.Name = "optMerge"
        Me.optMerge.Size = New System.Drawing.Size(158, 19)
        Me.optMerge.TabIndex = 1
        Me.optMerge.TabStop = True
        Me.optMerge.Text = "Merge file"
        Me.ToolTip.SetToolTip(Me.optMerge, "Merge the file into the current document")
        Me.optMerge.UseVisualStyleBackColor = True
        '
        'optOpen
        '
        Me.optOpen.AutoSize = True
        Me.optOpen.Checked = True
        Me.optOpen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.optOpen.Location = New System.Drawing.Point(3, 3)
        Me.optOpen.Name = "optOpen"
        Me.optOpen.Size = New System.Drawing.Size(158, 19)
        Me.optOpen.TabIndex = 0
        Me.optOpen.TabStop = True
        Me.optOpen.Text = "Open file"
        Me.ToolTip.SetToolTip(Me.optOpen, "Open the file as a new document")
        Me.optOpen.UseVisualStyleBackColor = True
        '
        'EH_FileDragDropOptions
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(174, 145)
        Me.Controls.Add(Me.tblOptions)
        Me.Controls.Add(Me.pnlButtons)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(180, 170)
        Me.Name = "EH_FileDragDropOptions"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "File Options"
        Me.pnlButtons.ResumeLayout(False)
        Me.tblOptions.ResumeLayout(False)
        Me.tblOptions.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents tblOptions As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents optOpen As System.Windows.Forms.RadioButton
    Friend WithEvents optMerge As System.Windows.Forms.RadioButton
    Friend WithEvents optReference As System.Windows.Forms.RadioButton
    Friend WithEvents optExamine As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip

End Class
End Namespace
