Namespace Grasshopper.GUI

    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
    Partial Class EH_LogViewer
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
            Me.tblControls = New System.Windows.Forms.ToolStrip()
            Me.btnSaveAs = New System.Windows.Forms.ToolStripButton()
            Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
            Me.btnInfo = New System.Windows.Forms.ToolStripButton()
            Me.btnWarnings = New System.Windows.Forms.ToolStripButton()
            Me.btnErrors = New System.Windows.Forms.ToolStripButton()
            Me.tblControls.SuspendLayout()
            Me.SuspendLayout()
            '
            'tblControls
            '
            Me.tblControls.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
            Me.tblControls.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnSaveAs, Me.ToolStripSeparator1, Me.btnInfo, Me.btnWarnings, Me.btnErrors})
            Me.tblControls.Location = New System.Drawing.Point(0, 0)
            Me.tblControls.Name = "tblControls"
            Me.tblControls.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
            Me.tblControls.Size = New System.Drawing.Size(829, 31)
            Me.tblControls.TabIndex = 1
            Me.tblControls.Text = "ToolStrip1"
            '
            'btnSaveAs
            '
            Me.btnSaveAs.Image = Global.My.Resources.Resources.File_Save
            Me.btnSaveAs.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            Me.btnSaveAs.ImageTransparentColor = System.Drawing.Color.Magenta
            Me.btnSaveAs.Margin = New System.Windows.Forms.Padding(5, 1, 0, 2)
            Me.btnSaveAs.Name = "btnSaveAs"
            Me.btnSaveAs.Size = New System.Drawing.Size(78, 28)
            Me.btnSaveAs.Text = "Save As..."
            '
            'ToolStripSeparator1
            '
            Me.ToolStripSeparator1.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
            Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
            Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 31)
            '
            'btnInfo
            '
            Me.btnInfo.Checked = True
            Me.btnInfo.CheckOnClick = True
            Me.btnInfo.CheckState = System.Windows.Forms.CheckState.Checked
            Me.btnInfo.Image = Global.My.Resources.Resources.OK_24x24
            Me.btnInfo.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            Me.btnInfo.ImageTransparentColor = System.Drawing.Color.Magenta
            Me.btnInfo.Margin = New System.Windows.Forms.Padding(5, 1, 5, 2)
            Me.btnInfo.Name = "btnInfo"
            Me.btnInfo.Size = New System.Drawing.Size(55, 28)
            Me.btnInfo.Text = "Info"
            Me.btnInfo.ToolTipText = "Include info messages in the log"
            '
            'btnWarnings
            '
            Me.btnWarnings.Checked = True
            Me.btnWarnings.CheckOnClick = True
            Me.btnWarnings.CheckState = System.Windows.Forms.CheckState.Checked
            Me.btnWarnings.Image = Global.My.Resources.Resources.Warning_24x24
            Me.btnWarnings.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            Me.btnWarnings.ImageTransparentColor = System.Drawing.Color.Magenta
            Me.btnWarnings.Margin = New System.Windows.Forms.Padding(0, 1, 5, 2)
            Me.btnWarnings.Name = "btnWarnings"
            Me.btnWarnings.Size = New System.Drawing.Size(80, 28)
            Me.btnWarnings.Text = "Warnings"
            Me.btnWarnings.ToolTipText = "Include warnings in the log"
            '
            'btnErrors
            '
            Me.btnErrors.Checked = True
            Me.btnErrors.CheckOnClick = True
            Me.btnErrors.CheckState = System.Windows.Forms.CheckState.Checked
            Me.btnErrors.Image = Global.My.Resources.Resources.Error_24x24
            Me.btnErrors.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
            Me.btnErrors.ImageTransparentColor = System.Drawing.Color.Magenta
            Me.btnErrors.Name = "btnErrors"
            Me.btnErrors.Size = New System.Drawing.Size(64, 28)
            Me.btnErrors.Text = "Errors"
            Me.btnErrors.ToolTipText = "Include errors in the log"
            '
            'EH_LogViewer
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.ClientSize = New System.Drawing.Size(829, 443)
            Me.Controls.Add(Me.tblControls)
            Me.KeyPreview = True
            Me.MaximizeBox = False
            Me.MinimizeBox = False
            Me.Name = "EH_LogViewer"
            Me.ShowIcon = False
            Me.ShowInTaskbar = False
            Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
            Me.Text = "Grasshopper Log"
            Me.tblControls.ResumeLayout(False)
            Me.tblControls.PerformLayout()
            Me.ResumeLayout(False)
            Me.PerformLayout()

        End Sub
        Friend WithEvents tblControls As System.Windows.Forms.ToolStrip
        Friend WithEvents btnSaveAs As System.Windows.Forms.ToolStripButton
        Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
        Friend WithEvents btnInfo As System.Windows.Forms.ToolStripButton
        Friend WithEvents btnWarnings As System.Windows.Forms.ToolStripButton
        Friend WithEvents btnErrors As System.Windows.Forms.ToolStripButton
    End Class

End Namespace
