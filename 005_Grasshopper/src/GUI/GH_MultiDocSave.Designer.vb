Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_MultiDocSave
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
    Me.CloseButton = New System.Windows.Forms.Button()
    Me.DocPanel = New System.Windows.Forms.Panel()
    Me.lblMessage = New System.Windows.Forms.Label()
    Me.pnlButtons.SuspendLayout()
    Me.SuspendLayout()
    '
    'pnlButtons
    '
    Me.pnlButtons.Controls.Add(Me.CloseButton)
    Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pnlButtons.Location = New System.Drawing.Point(3, 221)
    Me.pnlButtons.Name = "pnlButtons"
    Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Me.pnlButtons.Size = New System.Drawing.Size(412, 32)
    Me.pnlButtons.TabIndex = 0
    '
    'CloseButton
    '
    Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.CloseButton.Dock = System.Windows.Forms.DockStyle.Right
    Me.CloseButton.Location = New System.Drawing.Point(337, 8)
    Me.CloseButton.Name = "CloseButton"
    Me.CloseButton.Size = New System.Drawing.Size(75, 24)
    Me.CloseButton.TabIndex = 0
    Me.CloseButton.Text = "Close"
    Me.CloseButton.UseVisualStyleBackColor = True
    '
    'DocPanel
    '
    Me.DocPanel.AutoScroll = True
    Me.DocPanel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.DocPanel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.DocPanel.Location = New System.Drawing.Point(3, 43)
    Me.DocPanel.Name = "DocPanel"
    Me.DocPanel.Size = New System.Drawing.Size(412, 178)
    Me.DocPanel.TabIndex = 1
    '
    'lblMessage
    '
    Me.lblMessage.Dock = System.Windows.Forms.DockStyle.Top
    Me.lblMessage.Location = New System.Drawing.Point(3, 3)
    Me.lblMessage.Name = "lblMessage"
    Me.lblMessage.Size = New System.Drawing.Size(412, 40)
    Me.lblMessage.TabIndex = 2
    Me.lblMessage.Text = "You have unsaved documents. This is your last chance to save changes."
    Me.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'GH_MultiDocSave
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(418, 256)
    Me.ControlBox = False
    Me.Controls.Add(Me.DocPanel)
    Me.Controls.Add(Me.pnlButtons)
    Me.Controls.Add(Me.lblMessage)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "GH_MultiDocSave"
    Me.Padding = New System.Windows.Forms.Padding(3)
    Me.ShowIcon = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Grasshopper multi-save"
    Me.TopMost = True
    Me.pnlButtons.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents pnlButtons As System.Windows.Forms.Panel
  Friend WithEvents CloseButton As System.Windows.Forms.Button
  Friend WithEvents DocPanel As System.Windows.Forms.Panel
  Friend WithEvents lblMessage As System.Windows.Forms.Label
End Class
End Namespace
