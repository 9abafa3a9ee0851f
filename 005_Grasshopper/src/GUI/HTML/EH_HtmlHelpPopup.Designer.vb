Namespace Grasshopper.GUI.HTML

  <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
  Partial Class EH_HtmlHelpPopup
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer
    Friend WithEvents pnlContent As System.Windows.Forms.Panel
    Friend WithEvents pnlBar As System.Windows.Forms.Panel
    Friend WithEvents lblBar As System.Windows.Forms.Label
    Friend WithEvents lblClose As System.Windows.Forms.Label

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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EH_HtmlHelpPopup))
      Me.pnlContent = New System.Windows.Forms.Panel
      Me.pnlBar = New System.Windows.Forms.Panel
      Me.lblBar = New System.Windows.Forms.Label
      Me.lblClose = New System.Windows.Forms.Label
      Me.pnlContent.SuspendLayout()
      Me.pnlBar.SuspendLayout()
      Me.SuspendLayout()
      '
      'pnlContent
      '
      Me.pnlContent.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
      Me.pnlContent.Controls.Add(Me.pnlBar)
      Me.pnlContent.Dock = System.Windows.Forms.DockStyle.Fill
      Me.pnlContent.Location = New System.Drawing.Point(0, 0)
      Me.pnlContent.Name = "pnlContent"
      Me.pnlContent.Size = New System.Drawing.Size(375, 452)
      Me.pnlContent.TabIndex = 0
      '
      'pnlBar
      '
      Me.pnlBar.Controls.Add(Me.lblBar)
      Me.pnlBar.Controls.Add(Me.lblClose)
      Me.pnlBar.Dock = System.Windows.Forms.DockStyle.Top
      Me.pnlBar.Location = New System.Drawing.Point(0, 0)
      Me.pnlBar.Margin = New System.Windows.Forms.Padding(0)
      Me.pnlBar.Name = "pnlBar"
      Me.pnlBar.Size = New System.Drawing.Size(373, 16)
      Me.pnlBar.TabIndex = 0
      '
      'lblBar
      '
      Me.lblBar.BackColor = System.Drawing.SystemColors.Highlight
      Me.lblBar.Dock = System.Windows.Forms.DockStyle.Fill
      Me.lblBar.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.lblBar.ForeColor = System.Drawing.SystemColors.HighlightText
      Me.lblBar.Location = New System.Drawing.Point(0, 0)
      Me.lblBar.Name = "lblBar"
      Me.lblBar.Size = New System.Drawing.Size(357, 16)
      Me.lblBar.TabIndex = 0
      Me.lblBar.Text = "Grasshopper Help"
      '
      'lblClose
      '
      Me.lblClose.BackColor = System.Drawing.SystemColors.Highlight
      Me.lblClose.Dock = System.Windows.Forms.DockStyle.Right
      Me.lblClose.Image = CType(resources.GetObject("lblClose.Image"), System.Drawing.Image)
      Me.lblClose.Location = New System.Drawing.Point(357, 0)
      Me.lblClose.Margin = New System.Windows.Forms.Padding(0)
      Me.lblClose.Name = "lblClose"
      Me.lblClose.Size = New System.Drawing.Size(16, 16)
      Me.lblClose.TabIndex = 1
      '
      'EH_HtmlHelpPopup
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.ClientSize = New System.Drawing.Size(375, 452)
      Me.Controls.Add(Me.pnlContent)
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "EH_HtmlHelpPopup"
      Me.ShowIcon = False
      Me.ShowInTaskbar = False
      Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
      Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
      Me.Text = "Help popup"
      Me.pnlContent.ResumeLayout(False)
      Me.pnlBar.ResumeLayout(False)
      Me.ResumeLayout(False)

    End Sub

  End Class

End Namespace
