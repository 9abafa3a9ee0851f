Namespace Grasshopper.GUI
Partial Class GH_MDSliderDialog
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
    Me.pnlButtons = New System.Windows.Forms.Panel
    Me.btnOK = New System.Windows.Forms.Button
    Me.btnCancel = New System.Windows.Forms.Button
    Me.tblControls = New System.Windows.Forms.TableLayoutPanel
    Me.txtZDomain = New System.Windows.Forms.TextBox
    Me.lblZDomain = New System.Windows.Forms.Label
    Me.txtYDomain = New System.Windows.Forms.TextBox
    Me.lblYDomain = New System.Windows.Forms.Label
    Me.chkThreeDee = New System.Windows.Forms.CheckBox
    Me.lblXDomain = New System.Windows.Forms.Label
    Me.txtXDomain = New System.Windows.Forms.TextBox
    Me.pnlButtons.SuspendLayout()
    Me.tblControls.SuspendLayout()
    Me.SuspendLayout()
    '
    'pnlButtons
    '
    Me.pnlButtons.Controls.Add(Me.btnOK)
    Me.pnlButtons.Controls.Add(Me.btnCancel)
    Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pnlButtons.Location = New System.Drawing.Point(3, 138)
    Me.pnlButtons.Name = "pnlButtons"
    Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Me.pnlButtons.Size = New System.Drawing.Size(242, 32)
    Me.pnlButtons.TabIndex = 0
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(82, 8)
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
    Me.btnCancel.Location = New System.Drawing.Point(162, 8)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(80, 24)
    Me.btnCancel.TabIndex = 0
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'tblControls
    '
    Me.tblControls.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
    Me.tblControls.ColumnCount = 2
    Me.tblControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
    Me.tblControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblControls.Controls.Add(Me.txtZDomain, 1, 3)
    Me.tblControls.Controls.Add(Me.lblZDomain, 0, 3)
    Me.tblControls.Controls.Add(Me.txtYDomain, 1, 2)
    Me.tblControls.Controls.Add(Me.lblYDomain, 0, 2)
    Me.tblControls.Controls.Add(Me.chkThreeDee, 0, 0)
    Me.tblControls.Controls.Add(Me.lblXDomain, 0, 1)
    Me.tblControls.Controls.Add(Me.txtXDomain, 1, 1)
    Me.tblControls.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tblControls.Location = New System.Drawing.Point(3, 3)
    Me.tblControls.Name = "tblControls"
    Me.tblControls.RowCount = 5
    Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.tblControls.Size = New System.Drawing.Size(242, 135)
    Me.tblControls.TabIndex = 1
    '
    'txtZDomain
    '
    Me.txtZDomain.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtZDomain.Enabled = False
    Me.txtZDomain.Location = New System.Drawing.Point(84, 68)
    Me.txtZDomain.Margin = New System.Windows.Forms.Padding(0)
    Me.txtZDomain.Name = "txtZDomain"
    Me.txtZDomain.Size = New System.Drawing.Size(156, 20)
    Me.txtZDomain.TabIndex = 6
    Me.txtZDomain.Text = "0.0 To 1.0"
    Me.txtZDomain.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    '
    'lblZDomain
    '
    Me.lblZDomain.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblZDomain.Enabled = False
    Me.lblZDomain.Location = New System.Drawing.Point(7, 68)
    Me.lblZDomain.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
    Me.lblZDomain.Name = "lblZDomain"
    Me.lblZDomain.Size = New System.Drawing.Size(75, 20)
    Me.lblZDomain.TabIndex = 5
    Me.lblZDomain.Text = "Z-Domain"
    Me.lblZDomain.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'txtYDomain
    '
    Me.txtYDomain.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtYDomain.Location = New System.Drawing.Point(84, 46)
    Me.txtYDomain.Margin = New System.Windows.Forms.Padding(0)
    Me.txtYDomain.Name = "txtYDomain"
    Me.txtYDomain.Size = New System.Drawing.Size(156, 20)
    Me.txtYDomain.TabIndex = 4
    Me.txtYDomain.Text = "0.0 To 1.0"
    Me.txtYDomain.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    '
    'lblYDomain
    '
    Me.lblYDomain.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblYDomain.Location = New System.Drawing.Point(7, 46)
    Me.lblYDomain.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
    Me.lblYDomain.Name = "lblYDomain"
    Me.lblYDomain.Size = New System.Drawing.Size(75, 20)
    Me.lblYDomain.TabIndex = 3
    Me.lblYDomain.Text = "Y-Domain"
    Me.lblYDomain.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'chkThreeDee
    '
    Me.chkThreeDee.AutoSize = True
    Me.tblControls.SetColumnSpan(Me.chkThreeDee, 2)
    Me.chkThreeDee.Dock = System.Windows.Forms.DockStyle.Fill
    Me.chkThreeDee.Enabled = False
    Me.chkThreeDee.Location = New System.Drawing.Point(7, 2)
    Me.chkThreeDee.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
    Me.chkThreeDee.Name = "chkThreeDee"
    Me.chkThreeDee.Size = New System.Drawing.Size(233, 20)
    Me.chkThreeDee.TabIndex = 0
    Me.chkThreeDee.Text = "Three-dimensional GUI"
    Me.chkThreeDee.UseVisualStyleBackColor = True
    '
    'lblXDomain
    '
    Me.lblXDomain.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblXDomain.Location = New System.Drawing.Point(7, 24)
    Me.lblXDomain.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
    Me.lblXDomain.Name = "lblXDomain"
    Me.lblXDomain.Size = New System.Drawing.Size(75, 20)
    Me.lblXDomain.TabIndex = 1
    Me.lblXDomain.Text = "X-Domain"
    Me.lblXDomain.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'txtXDomain
    '
    Me.txtXDomain.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtXDomain.Location = New System.Drawing.Point(84, 24)
    Me.txtXDomain.Margin = New System.Windows.Forms.Padding(0)
    Me.txtXDomain.Name = "txtXDomain"
    Me.txtXDomain.Size = New System.Drawing.Size(156, 20)
    Me.txtXDomain.TabIndex = 2
    Me.txtXDomain.Text = "0.0 To 1.0"
    Me.txtXDomain.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    '
    'GH_MDSliderDialog
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(248, 173)
    Me.Controls.Add(Me.tblControls)
    Me.Controls.Add(Me.pnlButtons)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(245, 185)
    Me.Name = "GH_MDSliderDialog"
    Me.Padding = New System.Windows.Forms.Padding(3, 3, 3, 3)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Multi-dimensional slider properties"
    Me.pnlButtons.ResumeLayout(False)
    Me.tblControls.ResumeLayout(False)
    Me.tblControls.PerformLayout()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents pnlButtons As System.Windows.Forms.Panel
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents tblControls As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents chkThreeDee As System.Windows.Forms.CheckBox
  Friend WithEvents lblXDomain As System.Windows.Forms.Label
  Friend WithEvents txtXDomain As System.Windows.Forms.TextBox
  Friend WithEvents txtZDomain As System.Windows.Forms.TextBox
  Friend WithEvents lblZDomain As System.Windows.Forms.Label
  Friend WithEvents txtYDomain As System.Windows.Forms.TextBox
  Friend WithEvents lblYDomain As System.Windows.Forms.Label
End Class
End Namespace
