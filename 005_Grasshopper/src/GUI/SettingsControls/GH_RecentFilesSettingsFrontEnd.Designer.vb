Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GH_RecentFilesSettingsFrontEnd
  Inherits System.Windows.Forms.UserControl

  'UserControl successfully overrides Dispose to clean up the component list.
  <System.Diagnostics.DebuggerNonUserCode()>
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  'Required by the Control Designer
  Private components As System.ComponentModel.IContainer

  ' NOTE: The following procedure is required by the Component Designer
  ' It can be modified using the Component Designer.  Do not modify it
  ' using the code editor.
  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Me.RecentCount = New Grasshopper.GUI.Base.GH_DigitScroller()
    Me.GH_HorizontalSeparator1 = New Grasshopper.GUI.GH_HorizontalSeparator()
    Me.ButtonTable = New System.Windows.Forms.TableLayoutPanel()
    Me.RemoveAllFiles = New System.Windows.Forms.Button()
    Me.RemoveMissingFiles = New System.Windows.Forms.Button()
    Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
    Me.InfoLabel = New System.Windows.Forms.Label()
    Me.ButtonTable.SuspendLayout()
    Me.SuspendLayout()
    '
    'RecentCount
    '
    Me.RecentCount.AllowRadixDrag = False
    Me.RecentCount.AllowTextInput = True
    Me.RecentCount.DecimalPlaces = 0
    Me.RecentCount.Digits = 4
    Me.RecentCount.Dock = System.Windows.Forms.DockStyle.Top
    Me.RecentCount.Location = New System.Drawing.Point(0, 0)
    Me.RecentCount.Margin = New System.Windows.Forms.Padding(0)
    Me.RecentCount.MaximumValue = New Decimal(New Integer() {1000, 0, 0, 0})
    Me.RecentCount.MinimumValue = New Decimal(New Integer() {0, 0, 0, 0})
    Me.RecentCount.Name = "RecentCount"
    Me.RecentCount.Prefix = "Show"
    Me.RecentCount.Radix = -1
    Me.RecentCount.ShowTextInputOnDoubleClick = True
    Me.RecentCount.ShowTextInputOnKeyDown = True
    Me.RecentCount.Size = New System.Drawing.Size(288, 22)
    Me.RecentCount.Suffix = "recently used files"
    Me.RecentCount.TabIndex = 2
    Me.ToolTip.SetToolTip(Me.RecentCount, "Set how many of the remembered Recent Files are visible in the menu")
    Me.RecentCount.Value = New Decimal(New Integer() {100, 0, 0, 0})
    '
    'GH_HorizontalSeparator1
    '
    Me.GH_HorizontalSeparator1.DisplayMode = Grasshopper.GUI.GH_SeparatorDisplay.EtchedFading
    Me.GH_HorizontalSeparator1.Dock = System.Windows.Forms.DockStyle.Top
    Me.GH_HorizontalSeparator1.Location = New System.Drawing.Point(0, 48)
    Me.GH_HorizontalSeparator1.Margin = New System.Windows.Forms.Padding(0)
    Me.GH_HorizontalSeparator1.Name = "GH_HorizontalSeparator1"
    Me.GH_HorizontalSeparator1.Size = New System.Drawing.Size(288, 10)
    Me.GH_HorizontalSeparator1.TabIndex = 3
    '
    'ButtonTable
    '
    Me.ButtonTable.ColumnCount = 1
    Me.ButtonTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.ButtonTable.Controls.Add(Me.RemoveAllFiles, 0, 1)
    Me.ButtonTable.Controls.Add(Me.RemoveMissingFiles, 0, 0)
    Me.ButtonTable.Dock = System.Windows.Forms.DockStyle.Top
    Me.ButtonTable.Location = New System.Drawing.Point(0, 58)
    Me.ButtonTable.Name = "ButtonTable"
    Me.ButtonTable.RowCount = 2
    Me.ButtonTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.ButtonTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.ButtonTable.Size = New System.Drawing.Size(288, 55)
    Me.ButtonTable.TabIndex = 4
    '
    'RemoveAllFiles
    '
    Me.RemoveAllFiles.Dock = System.Windows.Forms.DockStyle.Fill
    Me.RemoveAllFiles.Location = New System.Drawing.Point(1, 28)
    Me.RemoveAllFiles.Margin = New System.Windows.Forms.Padding(1)
    Me.RemoveAllFiles.Name = "RemoveAllFiles"
    Me.RemoveAllFiles.Size = New System.Drawing.Size(286, 26)
    Me.RemoveAllFiles.TabIndex = 1
    Me.RemoveAllFiles.Text = "Remove all files"
    Me.ToolTip.SetToolTip(Me.RemoveAllFiles, "Clear the entire Recent Files list")
    Me.RemoveAllFiles.UseVisualStyleBackColor = True
    '
    'RemoveMissingFiles
    '
    Me.RemoveMissingFiles.Dock = System.Windows.Forms.DockStyle.Fill
    Me.RemoveMissingFiles.Location = New System.Drawing.Point(1, 1)
    Me.RemoveMissingFiles.Margin = New System.Windows.Forms.Padding(1)
    Me.RemoveMissingFiles.Name = "RemoveMissingFiles"
    Me.RemoveMissingFiles.Size = New System.Drawing.Size(286, 25)
    Me.RemoveMissingFiles.TabIndex = 0
    Me.RemoveMissingFiles.Text = "Remove missing files"
    Me.ToolTip.SetToolTip(Me.RemoveMissingFiles, "Remove all files from the Recent Files list that no longer exist on the disk")
    Me.RemoveMissingFiles.UseVisualStyleBackColor = True
    '
    'ToolTip
    '
    Me.ToolTip.AutoPopDelay = 32000
    Me.ToolTip.InitialDelay = 500
    Me.ToolTip.ReshowDelay = 100
    '
    'InfoLabel
    '
    Me.InfoLabel.Dock = System.Windows.Forms.DockStyle.Top
    Me.InfoLabel.ForeColor = System.Drawing.SystemColors.ControlDark
    Me.InfoLabel.Location = New System.Drawing.Point(0, 22)
    Me.InfoLabel.Name = "InfoLabel"
    Me.InfoLabel.Size = New System.Drawing.Size(288, 26)
    Me.InfoLabel.TabIndex = 5
    Me.InfoLabel.Text = "---"
    Me.InfoLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'GH_RecentFilesSettingsFrontEnd
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.ButtonTable)
    Me.Controls.Add(Me.GH_HorizontalSeparator1)
    Me.Controls.Add(Me.InfoLabel)
    Me.Controls.Add(Me.RecentCount)
    Me.Name = "GH_RecentFilesSettingsFrontEnd"
    Me.Size = New System.Drawing.Size(288, 115)
    Me.ButtonTable.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents RecentCount As Base.GH_DigitScroller
  Friend WithEvents GH_HorizontalSeparator1 As GH_HorizontalSeparator
  Friend WithEvents ButtonTable As TableLayoutPanel
  Friend WithEvents RemoveMissingFiles As Button
  Friend WithEvents RemoveAllFiles As Button
  Friend WithEvents ToolTip As ToolTip
  Friend WithEvents InfoLabel As Label
End Class
End Namespace
