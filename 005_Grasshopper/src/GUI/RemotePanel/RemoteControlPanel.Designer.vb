Namespace Grasshopper.GUI.RemotePanel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class RemoteControlPanel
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
        Me.LayoutControl = New Grasshopper.GUI.RemotePanel.RcpLayoutControl()
        Me.Toolbar = New Grasshopper.GUI.GH_Toolstrip()
        Me.PreviewOffButton = New System.Windows.Forms.ToolStripButton()
        Me.PreviewWireframeButton = New System.Windows.Forms.ToolStripButton()
        Me.PreviewShadedButton = New System.Windows.Forms.ToolStripButton()
        Me.EditModeButton = New System.Windows.Forms.ToolStripButton()
        Me.AddGroupButton = New System.Windows.Forms.ToolStripButton()
        Me.AddLabelButton = New System.Windows.Forms.ToolStripButton()
        Me.AddSeparatorButton = New System.Windows.Forms.ToolStripButton()
        Me.Toolbar.SuspendLayout()
        Me.SuspendLayout()
        '
        'LayoutControl
        '
        Me.LayoutControl.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutControl.EditMode = False
        Me.LayoutControl.Location = New System.Drawing.Point(0, 31)
        Me.LayoutControl.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.LayoutControl.Name = "LayoutControl"
        Me.LayoutControl.RcpLayout = Nothing
        Me.LayoutControl.Size = New System.Drawing.Size(538, 834)
        Me.LayoutControl.TabIndex = 1
        '
        'Toolbar
        '
        Me.Toolbar.AllowMerge = False
        Me.Toolbar.ClickThrough = True
        Me.Toolbar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.Toolbar.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.Toolbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PreviewOffButton, Me.PreviewWireframeButton, Me.PreviewShadedButton, Me.EditModeButton, Me.AddGroupButton, Me.AddLabelButton, Me.AddSeparatorButton})
        Me.Toolbar.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.Toolbar.Location = New System.Drawing.Point(0, 0)
        Me.Toolbar.Name = "Toolbar"
        Me.Toolbar.Padding = New System.Windows.Forms.Padding(0, 0, 2, 0)
        Me.Toolbar.Size = New System.Drawing.Size(538, 31)
        Me.Toolbar.Stretch = True
        Me.Toolbar.TabIndex = 0
        '
        'PreviewOffButton
        '
        Me.PreviewOffButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PreviewOffButton.Image = My.Resources.Res_CanvasToolbar.Preview_Off_24x24
        Me.PreviewOffButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PreviewOffButton.Name = "PreviewOffButton"
        Me.PreviewOffButton.Size = New System.Drawing.Size(28, 35)
        Me.PreviewOffButton.Text = "Preview Off"
        '
        'PreviewWireframeButton
        '
        Me.PreviewWireframeButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PreviewWireframeButton.Image = My.Resources.Res_CanvasToolbar.Preview_Wireframe_24x24
        Me.PreviewWireframeButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PreviewWireframeButton.Name = "PreviewWireframeButton"
        Me.PreviewWireframeButton.Size = New System.Drawing.Size(28, 35)
        Me.PreviewWireframeButton.Text = "Preview Wireframe"
        '
        'PreviewShadedButton
        '
        Me.PreviewShadedButton.Checked = True
        Me.PreviewShadedButton.CheckState = System.Windows.Forms.CheckState.Checked
        Me.PreviewShadedButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PreviewShadedButton.Image = My.Resources.Res_CanvasToolbar.Preview_Shaded_24x24
        Me.PreviewShadedButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PreviewShadedButton.Name = "PreviewShadedButton"
        Me.PreviewShadedButton.Size = New System.Drawing.Size(28, 35)
        Me.PreviewShadedButton.Text = "Preview Shaded"
        '
        'EditModeButton
        '
        Me.EditModeButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.EditModeButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.EditModeButton.Image = My.Resources.Res_CanvasToolbar.Edit_Mode_24x24
        Me.EditModeButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.EditModeButton.Name = "EditModeButton"
        Me.EditModeButton.Size = New System.Drawing.Size(28, 35)
        Me.EditModeButton.Text = "Edit Panel"
        '
        'AddGroupButton
        '
        Me.AddGroupButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.AddGroupButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AddGroupButton.Image = My.Resources.Res_CanvasToolbar.Add_Group_24x24
        Me.AddGroupButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AddGroupButton.Name = "AddGroupButton"
        Me.AddGroupButton.Size = New System.Drawing.Size(28, 35)
        Me.AddGroupButton.Text = "Add Group"
        Me.AddGroupButton.Visible = False
        '
        'AddLabelButton
        '
        Me.AddLabelButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.AddLabelButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AddLabelButton.Image = My.Resources.Res_CanvasToolbar.Add_Label_24x24
        Me.AddLabelButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AddLabelButton.Name = "AddLabelButton"
        Me.AddLabelButton.Size = New System.Drawing.Size(28, 35)
        Me.AddLabelButton.Text = "Add Group"
        Me.AddLabelButton.ToolTipText = "Add user label to last group"
        Me.AddLabelButton.Visible = False
        '
        'AddSeparatorButton
        '
        Me.AddSeparatorButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.AddSeparatorButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.AddSeparatorButton.Image = My.Resources.Res_CanvasToolbar.Add_Separator_24x24
        Me.AddSeparatorButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.AddSeparatorButton.Name = "AddSeparatorButton"
        Me.AddSeparatorButton.Size = New System.Drawing.Size(28, 35)
        Me.AddSeparatorButton.Text = "Add Separator"
        Me.AddSeparatorButton.ToolTipText = "Add separator to last group"
        Me.AddSeparatorButton.Visible = False
        '
        'RemoteControlPanel
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.LayoutControl)
        Me.Controls.Add(Me.Toolbar)
        Me.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.Name = "RemoteControlPanel"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 6)
        Me.Size = New System.Drawing.Size(538, 871)
        Me.Toolbar.ResumeLayout(False)
        Me.Toolbar.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents PreviewOffButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents PreviewWireframeButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents PreviewShadedButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents EditModeButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents LayoutControl As Grasshopper.GUI.RemotePanel.RcpLayoutControl
    Friend WithEvents AddGroupButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents AddLabelButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents Toolbar As Grasshopper.GUI.GH_Toolstrip
    Friend WithEvents AddSeparatorButton As System.Windows.Forms.ToolStripButton

End Class
End Namespace
