Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_QuickImageEditor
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
        Me.components = New System.ComponentModel.Container()
        Me.ImagePanel = New Grasshopper.GUI.GH_DoubleBufferedPanel()
        Me.ButtonPanel = New System.Windows.Forms.Panel()
        Me.CopyButton = New System.Windows.Forms.Button()
        Me.ButtonSave = New System.Windows.Forms.Button()
        Me.ImagePanelTooltip = New Grasshopper.GUI.GH_TooltipComponent()
        Me.WinTooltip = New System.Windows.Forms.ToolTip(Me.components)
        Me.ToolPanel = New Grasshopper.GUI.GH_DoubleBufferedPanel()
        Me.ToolPanelTooltip = New Grasshopper.GUI.GH_TooltipComponent()
        Me.ButtonPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ImagePanel
        '
        Me.ImagePanel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ImagePanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ImagePanel.Location = New System.Drawing.Point(4, 36)
        Me.ImagePanel.Name = "ImagePanel"
        Me.ImagePanel.Size = New System.Drawing.Size(814, 438)
        Me.ImagePanel.TabIndex = 0
        '
        'ButtonPanel
        '
        Me.ButtonPanel.Controls.Add(Me.CopyButton)
        Me.ButtonPanel.Controls.Add(Me.ButtonSave)
        Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonPanel.Location = New System.Drawing.Point(4, 474)
        Me.ButtonPanel.Name = "ButtonPanel"
        Me.ButtonPanel.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.ButtonPanel.Size = New System.Drawing.Size(814, 32)
        Me.ButtonPanel.TabIndex = 1
        '
        'CopyButton
        '
        Me.CopyButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.CopyButton.Location = New System.Drawing.Point(674, 8)
        Me.CopyButton.Name = "CopyButton"
        Me.CopyButton.Size = New System.Drawing.Size(70, 24)
        Me.CopyButton.TabIndex = 2
        Me.CopyButton.Text = "Copy"
        Me.WinTooltip.SetToolTip(Me.CopyButton, "Copy image to clipboard")
        Me.CopyButton.UseVisualStyleBackColor = True
        '
        'ButtonSave
        '
        Me.ButtonSave.Dock = System.Windows.Forms.DockStyle.Right
        Me.ButtonSave.Location = New System.Drawing.Point(744, 8)
        Me.ButtonSave.Name = "ButtonSave"
        Me.ButtonSave.Size = New System.Drawing.Size(70, 24)
        Me.ButtonSave.TabIndex = 0
        Me.ButtonSave.Text = "Save..."
        Me.WinTooltip.SetToolTip(Me.ButtonSave, "Save image to disk")
        Me.ButtonSave.UseVisualStyleBackColor = True
        '
        'ImagePanelTooltip
        '
        Me.ImagePanelTooltip.Tag = Nothing
        Me.ImagePanelTooltip.Target = Me.ImagePanel
        '
        'ToolPanel
        '
        Me.ToolPanel.Dock = System.Windows.Forms.DockStyle.Top
        Me.ToolPanel.Location = New System.Drawing.Point(4, 4)
        Me.ToolPanel.Name = "ToolPanel"
        Me.ToolPanel.Size = New System.Drawing.Size(814, 32)
        Me.ToolPanel.TabIndex = 2
        '
        'ToolPanelTooltip
        '
        Me.ToolPanelTooltip.Tag = Nothing
        Me.ToolPanelTooltip.Target = Me.ToolPanel
        '
        'GH_QuickImageEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(822, 510)
        Me.Controls.Add(Me.ImagePanel)
        Me.Controls.Add(Me.ButtonPanel)
        Me.Controls.Add(Me.ToolPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GH_QuickImageEditor"
        Me.Padding = New System.Windows.Forms.Padding(4)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Quick Image Editor"
        Me.ButtonPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ImagePanel As Grasshopper.GUI.GH_DoubleBufferedPanel
    Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
    Friend WithEvents ButtonSave As System.Windows.Forms.Button
    Private WithEvents ImagePanelTooltip As Grasshopper.GUI.GH_TooltipComponent
    Friend WithEvents CopyButton As System.Windows.Forms.Button
    Friend WithEvents WinTooltip As System.Windows.Forms.ToolTip
    Friend WithEvents ToolPanel As GH_DoubleBufferedPanel
    Friend WithEvents ToolPanelTooltip As GH_TooltipComponent
End Class
End Namespace
