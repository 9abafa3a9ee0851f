Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_TemplateFileSettings
  Inherits System.Windows.Forms.UserControl

  'UserControl overrides dispose to clean up the component list.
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
    Me.LayoutPanel = New System.Windows.Forms.TableLayoutPanel()
    Me.PathBrowser = New Grasshopper.GUI.GH_FolderPathBrowser()
    Me.InfoLabel = New System.Windows.Forms.Label()
    Me.LayoutPanel.SuspendLayout()
    Me.SuspendLayout()
    '
    'LayoutPanel
    '
    Me.LayoutPanel.ColumnCount = 1
    Me.LayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.LayoutPanel.Controls.Add(Me.PathBrowser, 0, 1)
    Me.LayoutPanel.Controls.Add(Me.InfoLabel, 0, 0)
    Me.LayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.LayoutPanel.Location = New System.Drawing.Point(0, 0)
    Me.LayoutPanel.Name = "LayoutPanel"
    Me.LayoutPanel.RowCount = 2
    Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.LayoutPanel.Size = New System.Drawing.Size(338, 46)
    Me.LayoutPanel.TabIndex = 0
    '
    'PathBrowser
    '
    Me.PathBrowser.BackColor = System.Drawing.SystemColors.Window
    Me.PathBrowser.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.PathBrowser.BrowseText = ""
    Me.PathBrowser.Dock = System.Windows.Forms.DockStyle.Fill
    Me.PathBrowser.Filter = "Grasshopper Files|*.gh"
    Me.PathBrowser.Location = New System.Drawing.Point(0, 24)
    Me.PathBrowser.Margin = New System.Windows.Forms.Padding(0)
    Me.PathBrowser.Name = "PathBrowser"
    Me.PathBrowser.Path = ""
    Me.PathBrowser.RequireExisting = True
    Me.PathBrowser.Size = New System.Drawing.Size(338, 22)
    Me.PathBrowser.TabIndex = 0
    '
    'InfoLabel
    '
    Me.InfoLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.InfoLabel.Location = New System.Drawing.Point(3, 0)
    Me.InfoLabel.Name = "InfoLabel"
    Me.InfoLabel.Size = New System.Drawing.Size(332, 24)
    Me.InfoLabel.TabIndex = 1
    Me.InfoLabel.Text = "Template to use when creating a new file."
    Me.InfoLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'GH_TemplateFileSettings
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.LayoutPanel)
    Me.Name = "GH_TemplateFileSettings"
    Me.Size = New System.Drawing.Size(338, 46)
    Me.LayoutPanel.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents LayoutPanel As TableLayoutPanel
  Friend WithEvents PathBrowser As GH_FolderPathBrowser
  Friend WithEvents InfoLabel As Label
End Class
End Namespace
