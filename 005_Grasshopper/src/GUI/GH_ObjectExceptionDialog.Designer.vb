Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_ObjectExceptionDialog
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
    Me.chkDontShow = New System.Windows.Forms.CheckBox()
    Me.btnOK = New System.Windows.Forms.Button()
    Me.tblException = New System.Windows.Forms.TableLayoutPanel()
    Me.lblIcon = New System.Windows.Forms.Label()
    Me.lblName = New System.Windows.Forms.Label()
    Me.lblException = New System.Windows.Forms.Label()
    Me.pnlButtons.SuspendLayout()
    Me.tblException.SuspendLayout()
    Me.SuspendLayout()
    '
    'pnlButtons
    '
    Me.pnlButtons.Controls.Add(Me.chkDontShow)
    Me.pnlButtons.Controls.Add(Me.btnOK)
    Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pnlButtons.Location = New System.Drawing.Point(3, 158)
    Me.pnlButtons.Name = "pnlButtons"
    Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Me.pnlButtons.Size = New System.Drawing.Size(343, 32)
    Me.pnlButtons.TabIndex = 0
    '
    'chkDontShow
    '
    Me.chkDontShow.AutoSize = True
    Me.chkDontShow.Dock = System.Windows.Forms.DockStyle.Fill
    Me.chkDontShow.Location = New System.Drawing.Point(0, 8)
    Me.chkDontShow.Name = "chkDontShow"
    Me.chkDontShow.Size = New System.Drawing.Size(263, 24)
    Me.chkDontShow.TabIndex = 1
    Me.chkDontShow.Text = "Don't show again"
    Me.chkDontShow.UseVisualStyleBackColor = True
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(263, 8)
    Me.btnOK.Name = "btnOK"
    Me.btnOK.Size = New System.Drawing.Size(80, 24)
    Me.btnOK.TabIndex = 0
    Me.btnOK.Text = "OK"
    Me.btnOK.UseVisualStyleBackColor = True
    '
    'tblException
    '
    Me.tblException.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
    Me.tblException.ColumnCount = 2
    Me.tblException.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.tblException.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblException.Controls.Add(Me.lblIcon, 0, 0)
    Me.tblException.Controls.Add(Me.lblName, 1, 0)
    Me.tblException.Controls.Add(Me.lblException, 0, 1)
    Me.tblException.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tblException.Location = New System.Drawing.Point(3, 3)
    Me.tblException.Name = "tblException"
    Me.tblException.RowCount = 2
    Me.tblException.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.tblException.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblException.Size = New System.Drawing.Size(343, 155)
    Me.tblException.TabIndex = 1
    '
    'lblIcon
    '
    Me.lblIcon.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblIcon.Location = New System.Drawing.Point(2, 2)
    Me.lblIcon.Margin = New System.Windows.Forms.Padding(0)
    Me.lblIcon.Name = "lblIcon"
    Me.lblIcon.Size = New System.Drawing.Size(30, 30)
    Me.lblIcon.TabIndex = 0
    '
    'lblName
    '
    Me.lblName.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblName.Location = New System.Drawing.Point(39, 2)
    Me.lblName.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
    Me.lblName.Name = "lblName"
    Me.lblName.Size = New System.Drawing.Size(302, 30)
    Me.lblName.TabIndex = 1
    Me.lblName.Text = "<Name>"
    Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'lblException
    '
    Me.lblException.AutoSize = True
    Me.tblException.SetColumnSpan(Me.lblException, 2)
    Me.lblException.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblException.Location = New System.Drawing.Point(2, 34)
    Me.lblException.Margin = New System.Windows.Forms.Padding(0, 0, 10, 0)
    Me.lblException.Name = "lblException"
    Me.lblException.Size = New System.Drawing.Size(329, 119)
    Me.lblException.TabIndex = 2
    Me.lblException.Text = "<Exception>"
    Me.lblException.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'GH_ObjectExceptionDialog
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(349, 193)
    Me.ControlBox = False
    Me.Controls.Add(Me.tblException)
    Me.Controls.Add(Me.pnlButtons)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(300, 180)
    Me.Name = "GH_ObjectExceptionDialog"
    Me.Padding = New System.Windows.Forms.Padding(3)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Component Exception"
    Me.pnlButtons.ResumeLayout(False)
    Me.pnlButtons.PerformLayout()
    Me.tblException.ResumeLayout(False)
    Me.tblException.PerformLayout()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents pnlButtons As System.Windows.Forms.Panel
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents chkDontShow As System.Windows.Forms.CheckBox
  Friend WithEvents tblException As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents lblIcon As System.Windows.Forms.Label
  Friend WithEvents lblName As System.Windows.Forms.Label
  Friend WithEvents lblException As System.Windows.Forms.Label
End Class
End Namespace
