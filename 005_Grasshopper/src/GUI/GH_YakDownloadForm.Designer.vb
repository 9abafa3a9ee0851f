Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_YakDownloadForm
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
    Me.TextBox = New System.Windows.Forms.TextBox()
    Me.InfoLabel = New System.Windows.Forms.Label()
    Me.TableLayout = New System.Windows.Forms.TableLayoutPanel()
    Me.LinkLabel = New System.Windows.Forms.LinkLabel()
    Me.Button = New System.Windows.Forms.Button()
    Me.TableLayout.SuspendLayout()
    Me.SuspendLayout()
    '
    'TextBox
    '
    Me.TextBox.BackColor = System.Drawing.SystemColors.Window
    Me.TextBox.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TextBox.Location = New System.Drawing.Point(5, 69)
    Me.TextBox.Margin = New System.Windows.Forms.Padding(5, 0, 5, 3)
    Me.TextBox.Multiline = True
    Me.TextBox.Name = "TextBox"
    Me.TextBox.ReadOnly = True
    Me.TextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
    Me.TextBox.Size = New System.Drawing.Size(374, 207)
    Me.TextBox.TabIndex = 0
    Me.TextBox.TabStop = False
    '
    'InfoLabel
    '
    Me.InfoLabel.AutoSize = True
    Me.InfoLabel.Location = New System.Drawing.Point(5, 0)
    Me.InfoLabel.Margin = New System.Windows.Forms.Padding(5, 0, 5, 5)
    Me.InfoLabel.Name = "InfoLabel"
    Me.InfoLabel.Padding = New System.Windows.Forms.Padding(0, 10, 0, 5)
    Me.InfoLabel.Size = New System.Drawing.Size(371, 41)
    Me.InfoLabel.TabIndex = 1
    Me.InfoLabel.Text = "Checking to see if any of the missing plug-ins are available from the Package Man" &
    "ager and, if so, downloading and installing them."
    '
    'TableLayout
    '
    Me.TableLayout.ColumnCount = 1
    Me.TableLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayout.Controls.Add(Me.TextBox, 0, 2)
    Me.TableLayout.Controls.Add(Me.InfoLabel, 0, 0)
    Me.TableLayout.Controls.Add(Me.LinkLabel, 0, 1)
    Me.TableLayout.Controls.Add(Me.Button, 0, 3)
    Me.TableLayout.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayout.Location = New System.Drawing.Point(0, 0)
    Me.TableLayout.Name = "TableLayout"
    Me.TableLayout.RowCount = 4
    Me.TableLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
    Me.TableLayout.Size = New System.Drawing.Size(384, 311)
    Me.TableLayout.TabIndex = 2
    '
    'LinkLabel
    '
    Me.LinkLabel.AutoSize = True
    Me.LinkLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.LinkLabel.Location = New System.Drawing.Point(5, 46)
    Me.LinkLabel.Margin = New System.Windows.Forms.Padding(5, 0, 5, 5)
    Me.LinkLabel.Name = "LinkLabel"
    Me.LinkLabel.Padding = New System.Windows.Forms.Padding(0, 0, 0, 5)
    Me.LinkLabel.Size = New System.Drawing.Size(374, 18)
    Me.LinkLabel.TabIndex = 3
    Me.LinkLabel.TabStop = True
    Me.LinkLabel.Text = "Find out more..."
    '
    'Button
    '
    Me.Button.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.Button.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Button.Location = New System.Drawing.Point(5, 280)
    Me.Button.Margin = New System.Windows.Forms.Padding(5, 1, 5, 5)
    Me.Button.Name = "Button"
    Me.Button.Size = New System.Drawing.Size(374, 26)
    Me.Button.TabIndex = 2
    Me.Button.Text = "Cancel"
    Me.Button.UseVisualStyleBackColor = True
    '
    'GH_YakDownloadForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(384, 311)
    Me.Controls.Add(Me.TableLayout)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
    Me.Name = "GH_YakDownloadForm"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Package Restore"
    Me.TableLayout.ResumeLayout(False)
    Me.TableLayout.PerformLayout()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents TextBox As System.Windows.Forms.TextBox
  Friend WithEvents InfoLabel As System.Windows.Forms.Label
  Friend WithEvents TableLayout As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents Button As System.Windows.Forms.Button
  Friend WithEvents LinkLabel As System.Windows.Forms.LinkLabel
End Class
End Namespace
