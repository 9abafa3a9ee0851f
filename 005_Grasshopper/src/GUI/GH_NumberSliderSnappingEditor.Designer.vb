Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_NumberSliderSnappingEditor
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
    Me.ButtonPanel = New System.Windows.Forms.Panel()
    Me.OkButton = New System.Windows.Forms.Button()
    Me.SnappingTextBox = New System.Windows.Forms.TextBox()
    Me.ButtonPanel.SuspendLayout()
    Me.SuspendLayout()
    '
    'ButtonPanel
    '
    Me.ButtonPanel.Controls.Add(Me.OkButton)
    Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.ButtonPanel.Location = New System.Drawing.Point(0, 191)
    Me.ButtonPanel.Name = "ButtonPanel"
    Me.ButtonPanel.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Me.ButtonPanel.Size = New System.Drawing.Size(238, 32)
    Me.ButtonPanel.TabIndex = 0
    '
    'OkButton
    '
    Me.OkButton.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.OkButton.Dock = System.Windows.Forms.DockStyle.Right
    Me.OkButton.Location = New System.Drawing.Point(158, 8)
    Me.OkButton.Name = "OkButton"
    Me.OkButton.Size = New System.Drawing.Size(80, 24)
    Me.OkButton.TabIndex = 0
    Me.OkButton.Text = "OK"
    Me.OkButton.UseVisualStyleBackColor = True
    '
    'SnappingTextBox
    '
    Me.SnappingTextBox.Dock = System.Windows.Forms.DockStyle.Fill
    Me.SnappingTextBox.Location = New System.Drawing.Point(0, 0)
    Me.SnappingTextBox.Multiline = True
    Me.SnappingTextBox.Name = "SnappingTextBox"
    Me.SnappingTextBox.Size = New System.Drawing.Size(238, 191)
    Me.SnappingTextBox.TabIndex = 1
    '
    'GH_NumberSliderSnappingEditor
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(238, 223)
    Me.Controls.Add(Me.SnappingTextBox)
    Me.Controls.Add(Me.ButtonPanel)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
    Me.Name = "GH_NumberSliderSnappingEditor"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Slider snapping values"
    Me.ButtonPanel.ResumeLayout(False)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
  Friend WithEvents OkButton As System.Windows.Forms.Button
  Friend WithEvents SnappingTextBox As TextBox
End Class
End Namespace
