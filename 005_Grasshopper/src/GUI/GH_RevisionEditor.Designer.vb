Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_RevisionEditor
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
    Me.lblDate = New System.Windows.Forms.Label()
    Me.txtRevision = New System.Windows.Forms.TextBox()
    Me.pnlButtons.SuspendLayout()
    Me.SuspendLayout()
    '
    'pnlButtons
    '
    Me.pnlButtons.Controls.Add(Me.btnOK)
    Me.pnlButtons.Controls.Add(Me.btnCancel)
    Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pnlButtons.Location = New System.Drawing.Point(5, 147)
    Me.pnlButtons.Name = "pnlButtons"
    Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Me.pnlButtons.Size = New System.Drawing.Size(338, 32)
    Me.pnlButtons.TabIndex = 0
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(178, 8)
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
    Me.btnCancel.Location = New System.Drawing.Point(258, 8)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(80, 24)
    Me.btnCancel.TabIndex = 0
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'lblDate
    '
    Me.lblDate.Dock = System.Windows.Forms.DockStyle.Top
    Me.lblDate.Location = New System.Drawing.Point(5, 5)
    Me.lblDate.Name = "lblDate"
    Me.lblDate.Size = New System.Drawing.Size(338, 20)
    Me.lblDate.TabIndex = 1
    Me.lblDate.Text = "Revision Date: {0}"
    '
    'txtRevision
    '
    Me.txtRevision.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtRevision.Location = New System.Drawing.Point(5, 25)
    Me.txtRevision.Multiline = True
    Me.txtRevision.Name = "txtRevision"
    Me.txtRevision.Size = New System.Drawing.Size(338, 122)
    Me.txtRevision.TabIndex = 2
    '
    'GH_RevisionEditor
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(348, 184)
    Me.Controls.Add(Me.txtRevision)
    Me.Controls.Add(Me.lblDate)
    Me.Controls.Add(Me.pnlButtons)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
    Me.KeyPreview = True
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "GH_RevisionEditor"
    Me.Padding = New System.Windows.Forms.Padding(5)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Revision Editor"
    Me.pnlButtons.ResumeLayout(False)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents pnlButtons As System.Windows.Forms.Panel
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents lblDate As System.Windows.Forms.Label
  Friend WithEvents txtRevision As System.Windows.Forms.TextBox
End Class
End Namespace
