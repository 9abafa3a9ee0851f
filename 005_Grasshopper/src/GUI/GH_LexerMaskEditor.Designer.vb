Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_LexerMaskEditor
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
    Me.btnOK = New System.Windows.Forms.Button()
    Me.btnCancel = New System.Windows.Forms.Button()
    Me.tblControls = New System.Windows.Forms.TableLayoutPanel()
    Me.lblIcon = New System.Windows.Forms.Label()
    Me.lblMask = New System.Windows.Forms.Label()
    Me.txtMask = New System.Windows.Forms.TextBox()
    Me.lblInfo = New System.Windows.Forms.Label()
    Me.pnlButtons.SuspendLayout()
    Me.tblControls.SuspendLayout()
    Me.SuspendLayout()
    '
    'pnlButtons
    '
    Me.pnlButtons.Controls.Add(Me.btnOK)
    Me.pnlButtons.Controls.Add(Me.btnCancel)
    Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pnlButtons.Location = New System.Drawing.Point(3, 85)
    Me.pnlButtons.Name = "pnlButtons"
    Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 16, 0, 0)
    Me.pnlButtons.Size = New System.Drawing.Size(325, 40)
    Me.pnlButtons.TabIndex = 0
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(165, 16)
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
    Me.btnCancel.Location = New System.Drawing.Point(245, 16)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(80, 24)
    Me.btnCancel.TabIndex = 0
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'tblControls
    '
    Me.tblControls.ColumnCount = 2
    Me.tblControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 50.0!))
    Me.tblControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblControls.Controls.Add(Me.lblIcon, 0, 0)
    Me.tblControls.Controls.Add(Me.lblMask, 0, 1)
    Me.tblControls.Controls.Add(Me.txtMask, 1, 1)
    Me.tblControls.Controls.Add(Me.lblInfo, 1, 0)
    Me.tblControls.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tblControls.Location = New System.Drawing.Point(3, 3)
    Me.tblControls.Name = "tblControls"
    Me.tblControls.RowCount = 2
    Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
    Me.tblControls.Size = New System.Drawing.Size(325, 82)
    Me.tblControls.TabIndex = 1
    '
    'lblIcon
    '
    Me.lblIcon.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblIcon.Image = Global.My.Resources.Res_SignalIcons.Warning_40x40
    Me.lblIcon.Location = New System.Drawing.Point(1, 1)
    Me.lblIcon.Margin = New System.Windows.Forms.Padding(1)
    Me.lblIcon.Name = "lblIcon"
    Me.lblIcon.Size = New System.Drawing.Size(48, 56)
    Me.lblIcon.TabIndex = 3
    Me.lblIcon.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'lblMask
    '
    Me.lblMask.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblMask.Location = New System.Drawing.Point(1, 59)
    Me.lblMask.Margin = New System.Windows.Forms.Padding(1)
    Me.lblMask.Name = "lblMask"
    Me.lblMask.Size = New System.Drawing.Size(48, 22)
    Me.lblMask.TabIndex = 0
    Me.lblMask.Text = "Mask"
    Me.lblMask.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'txtMask
    '
    Me.txtMask.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtMask.Location = New System.Drawing.Point(50, 60)
    Me.txtMask.Margin = New System.Windows.Forms.Padding(0, 2, 0, 0)
    Me.txtMask.Name = "txtMask"
    Me.txtMask.Size = New System.Drawing.Size(275, 20)
    Me.txtMask.TabIndex = 1
    Me.txtMask.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    Me.txtMask.WordWrap = False
    '
    'lblInfo
    '
    Me.lblInfo.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblInfo.ForeColor = System.Drawing.SystemColors.ControlDark
    Me.lblInfo.Location = New System.Drawing.Point(53, 3)
    Me.lblInfo.Margin = New System.Windows.Forms.Padding(3)
    Me.lblInfo.Name = "lblInfo"
    Me.lblInfo.Size = New System.Drawing.Size(269, 52)
    Me.lblInfo.TabIndex = 2
    Me.lblInfo.Text = "Enter your Lexical mask here. Lexical masks must adhere to strict rules. See the P" & _
    "ath Lexer object helpfile for further details."
    '
    'GH_LexerMaskEditor
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(331, 128)
    Me.Controls.Add(Me.tblControls)
    Me.Controls.Add(Me.pnlButtons)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "GH_LexerMaskEditor"
    Me.Padding = New System.Windows.Forms.Padding(3)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Lexical Mask Editor"
    Me.pnlButtons.ResumeLayout(False)
    Me.tblControls.ResumeLayout(False)
    Me.tblControls.PerformLayout()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents pnlButtons As System.Windows.Forms.Panel
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents tblControls As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents lblMask As System.Windows.Forms.Label
  Friend WithEvents txtMask As System.Windows.Forms.TextBox
  Friend WithEvents lblInfo As System.Windows.Forms.Label
  Friend WithEvents lblIcon As System.Windows.Forms.Label
End Class
End Namespace
