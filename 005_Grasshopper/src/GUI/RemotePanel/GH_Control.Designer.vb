Namespace Grasshopper.GUI.RemotePanel
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_Control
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
        Me.tlbDefAccess = New System.Windows.Forms.ToolStrip()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnRecompute = New System.Windows.Forms.ToolStripButton()
        Me.btnPreviewSettings = New System.Windows.Forms.ToolStripDropDownButton()
        Me.btnNoPreview = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnWireframePreview = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnShadedPreview = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnPopulate = New System.Windows.Forms.ToolStripButton()
        Me.tlbDefAccess.SuspendLayout()
        Me.SuspendLayout()
        '
        'tlbDefAccess
        '
        Me.tlbDefAccess.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tlbDefAccess.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnRecompute, Me.btnPreviewSettings, Me.ToolStripSeparator1, Me.btnPopulate})
        Me.tlbDefAccess.Location = New System.Drawing.Point(0, 0)
        Me.tlbDefAccess.Name = "tlbDefAccess"
        Me.tlbDefAccess.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tlbDefAccess.Size = New System.Drawing.Size(221, 27)
        Me.tlbDefAccess.TabIndex = 0
        Me.tlbDefAccess.Text = "DockBar Toolstrip"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 27)
        '
        'btnRecompute
        '
        Me.btnRecompute.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnRecompute.Image = My.Resources.Res_WheelMenu.Recompute_24x24
        Me.btnRecompute.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnRecompute.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnRecompute.Name = "btnRecompute"
        Me.btnRecompute.Size = New System.Drawing.Size(24, 24)
        Me.btnRecompute.Text = "Rebuild solution"
        '
        'btnPreviewSettings
        '
        Me.btnPreviewSettings.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPreviewSettings.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnNoPreview, Me.btnWireframePreview, Me.btnShadedPreview})
        Me.btnPreviewSettings.Image = My.Resources.Res_CanvasToolbar.Preview_Shaded_24x24
        Me.btnPreviewSettings.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnPreviewSettings.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnPreviewSettings.Name = "btnPreviewSettings"
        Me.btnPreviewSettings.Size = New System.Drawing.Size(33, 24)
        Me.btnPreviewSettings.Text = "Preview Mode"
        '
        'btnNoPreview
        '
        Me.btnNoPreview.Image = My.Resources.Res_CanvasToolbar.Preview_Off_24x24
        Me.btnNoPreview.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnNoPreview.Name = "btnNoPreview"
        Me.btnNoPreview.Size = New System.Drawing.Size(169, 26)
        Me.btnNoPreview.Text = "No preview"
        '
        'btnWireframePreview
        '
        Me.btnWireframePreview.Image = My.Resources.Res_CanvasToolbar.Preview_Wireframe_24x24
        Me.btnWireframePreview.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnWireframePreview.Name = "btnWireframePreview"
        Me.btnWireframePreview.Size = New System.Drawing.Size(169, 26)
        Me.btnWireframePreview.Text = "Wireframe preview"
        '
        'btnShadedPreview
        '
        Me.btnShadedPreview.Image = My.Resources.Res_CanvasToolbar.Preview_Shaded_24x24
        Me.btnShadedPreview.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnShadedPreview.Name = "btnShadedPreview"
        Me.btnShadedPreview.Size = New System.Drawing.Size(169, 26)
        Me.btnShadedPreview.Text = "Shaded preview"
        '
        'btnPopulate
        '
        Me.btnPopulate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnPopulate.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnPopulate.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnPopulate.Name = "btnPopulate"
        Me.btnPopulate.Size = New System.Drawing.Size(24, 24)
        Me.btnPopulate.Text = "Populate"
        '
        'GH_DockBar
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tlbDefAccess)
        Me.Name = "GH_DockBar"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 3)
        Me.Size = New System.Drawing.Size(221, 302)
        Me.tlbDefAccess.ResumeLayout(False)
        Me.tlbDefAccess.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tlbDefAccess As System.Windows.Forms.ToolStrip
    Friend WithEvents btnRecompute As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnPreviewSettings As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents btnNoPreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnWireframePreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnShadedPreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnPopulate As System.Windows.Forms.ToolStripButton

End Class
End Namespace
