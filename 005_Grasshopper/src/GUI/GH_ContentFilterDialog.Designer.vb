Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_ContentFilterDialog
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
    Me.Layout = New System.Windows.Forms.TableLayoutPanel()
    Me.ButtonOK = New System.Windows.Forms.Button()
    Me.InfoLabel = New System.Windows.Forms.Label()
    Me.GH_PruderySettingsFrontEnd1 = New Grasshopper.GUI.SettingsControls.GH_PruderySettingsFrontEnd()
    Me.Layout.SuspendLayout()
    Me.SuspendLayout()
    '
    'Layout
    '
    Me.Layout.ColumnCount = 1
    Me.Layout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.Layout.Controls.Add(Me.ButtonOK, 0, 2)
    Me.Layout.Controls.Add(Me.InfoLabel, 0, 0)
    Me.Layout.Controls.Add(Me.GH_PruderySettingsFrontEnd1, 0, 1)
    Me.Layout.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Layout.Location = New System.Drawing.Point(0, 0)
    Me.Layout.Name = "Layout"
    Me.Layout.RowCount = 3
    Me.Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
    Me.Layout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
    Me.Layout.Size = New System.Drawing.Size(304, 234)
    Me.Layout.TabIndex = 0
    '
    'ButtonOK
    '
    Me.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.ButtonOK.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ButtonOK.Location = New System.Drawing.Point(3, 205)
    Me.ButtonOK.Name = "ButtonOK"
    Me.ButtonOK.Size = New System.Drawing.Size(298, 26)
    Me.ButtonOK.TabIndex = 0
    Me.ButtonOK.Text = "Apply Filter"
    Me.ButtonOK.UseVisualStyleBackColor = True
    '
    'InfoLabel
    '
    Me.InfoLabel.AutoSize = True
    Me.InfoLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.InfoLabel.Location = New System.Drawing.Point(3, 3)
    Me.InfoLabel.Margin = New System.Windows.Forms.Padding(3)
    Me.InfoLabel.Name = "InfoLabel"
    Me.InfoLabel.Size = New System.Drawing.Size(298, 96)
    Me.InfoLabel.TabIndex = 1
    Me.InfoLabel.Text = "The Grasshopper interface may contain elements that are unsuitable for the innoce" & _
    "nt or those with fragile sensibilities. Please pick the filter strength that best" & _
    " suits you."
    Me.InfoLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'GH_PruderySettingsFrontEnd1
    '
    Me.GH_PruderySettingsFrontEnd1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GH_PruderySettingsFrontEnd1.Location = New System.Drawing.Point(10, 105)
    Me.GH_PruderySettingsFrontEnd1.Margin = New System.Windows.Forms.Padding(10, 3, 3, 3)
    Me.GH_PruderySettingsFrontEnd1.Name = "GH_PruderySettingsFrontEnd1"
    Me.GH_PruderySettingsFrontEnd1.Size = New System.Drawing.Size(291, 94)
    Me.GH_PruderySettingsFrontEnd1.TabIndex = 2
    '
    'GH_ContentFilterDialog
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(304, 234)
    Me.ControlBox = false
    Me.Controls.Add(Me.Layout)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
    Me.MinimumSize = New System.Drawing.Size(320, 250)
    Me.Name = "GH_ContentFilterDialog"
    Me.ShowIcon = false
    Me.ShowInTaskbar = false
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Content Filter"
    Me.Layout.ResumeLayout(false)
    Me.Layout.PerformLayout
    Me.ResumeLayout(false)

End Sub
    Friend WithEvents Layout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents InfoLabel As System.Windows.Forms.Label
    Friend WithEvents GH_PruderySettingsFrontEnd1 As Grasshopper.GUI.SettingsControls.GH_PruderySettingsFrontEnd
End Class
End Namespace
