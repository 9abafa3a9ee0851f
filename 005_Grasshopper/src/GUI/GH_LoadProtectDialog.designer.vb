Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_LoadProtectDialog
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
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GH_LoadProtectDialog))
    Me.LayoutPanel = New System.Windows.Forms.TableLayoutPanel()
    Me.ButtonLoadAlways = New System.Windows.Forms.Button()
    Me.ButtonLoad = New System.Windows.Forms.Button()
    Me.InfoLabel = New System.Windows.Forms.Label()
    Me.ButtonOmit = New System.Windows.Forms.Button()
    Me.LayoutPanel.SuspendLayout()
    Me.SuspendLayout()
    '
    'LayoutPanel
    '
    Me.LayoutPanel.ColumnCount = 1
    Me.LayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100!))
    Me.LayoutPanel.Controls.Add(Me.ButtonLoadAlways, 0, 3)
    Me.LayoutPanel.Controls.Add(Me.ButtonLoad, 0, 2)
    Me.LayoutPanel.Controls.Add(Me.InfoLabel, 0, 0)
    Me.LayoutPanel.Controls.Add(Me.ButtonOmit, 0, 1)
    Me.LayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.LayoutPanel.Location = New System.Drawing.Point(0, 0)
    Me.LayoutPanel.Name = "LayoutPanel"
    Me.LayoutPanel.RowCount = 4
    Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100!))
    Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
    Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
    Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
    Me.LayoutPanel.Size = New System.Drawing.Size(370, 206)
    Me.LayoutPanel.TabIndex = 0
    '
    'ButtonLoadAlways
    '
    Me.ButtonLoadAlways.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ButtonLoadAlways.Image = My.Resources.Res_GUI.TimersFree_16x16
    Me.ButtonLoadAlways.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.ButtonLoadAlways.Location = New System.Drawing.Point(3, 177)
    Me.ButtonLoadAlways.Name = "ButtonLoadAlways"
    Me.ButtonLoadAlways.Size = New System.Drawing.Size(364, 26)
    Me.ButtonLoadAlways.TabIndex = 3
    Me.ButtonLoadAlways.Text = "Load <gha>.gha and don't ask again"
    Me.ButtonLoadAlways.UseVisualStyleBackColor = True
    '
    'ButtonLoad
    '
    Me.ButtonLoad.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ButtonLoad.Image = My.Resources.Res_GUI.TimersFree_16x16
    Me.ButtonLoad.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.ButtonLoad.Location = New System.Drawing.Point(3, 145)
    Me.ButtonLoad.Name = "ButtonLoad"
    Me.ButtonLoad.Size = New System.Drawing.Size(364, 26)
    Me.ButtonLoad.TabIndex = 2
    Me.ButtonLoad.Text = "Load <gha>.gha this time"
    Me.ButtonLoad.UseVisualStyleBackColor = True
    '
    'InfoLabel
    '
    Me.InfoLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.InfoLabel.Location = New System.Drawing.Point(3, 0)
    Me.InfoLabel.Name = "InfoLabel"
    Me.InfoLabel.Size = New System.Drawing.Size(364, 110)
    Me.InfoLabel.TabIndex = 0
    Me.InfoLabel.Text = resources.GetString("InfoLabel.Text")
    Me.InfoLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'ButtonOmit
    '
    Me.ButtonOmit.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ButtonOmit.Image = My.Resources.Res_GUI.TimersBlocked_16x16
    Me.ButtonOmit.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    Me.ButtonOmit.Location = New System.Drawing.Point(3, 113)
    Me.ButtonOmit.Name = "ButtonOmit"
    Me.ButtonOmit.Size = New System.Drawing.Size(364, 26)
    Me.ButtonOmit.TabIndex = 1
    Me.ButtonOmit.Text = "Do not load <gha>.gha this time"
    Me.ButtonOmit.UseVisualStyleBackColor = True
    '
    'GH_LoadProtectDialog
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(370, 206)
    Me.Controls.Add(Me.LayoutPanel)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
    Me.MinimumSize = New System.Drawing.Size(380, 240)
    Me.Name = "GH_LoadProtectDialog"
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Grasshopper Plug-in Load Protection"
    Me.LayoutPanel.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents LayoutPanel As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents InfoLabel As System.Windows.Forms.Label
  Friend WithEvents ButtonOmit As System.Windows.Forms.Button
  Friend WithEvents ButtonLoadAlways As System.Windows.Forms.Button
  Friend WithEvents ButtonLoad As System.Windows.Forms.Button
End Class
End Namespace
