Namespace Grasshopper.GUI

Partial Class GH_PanelEditorControl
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
        Me.ContentBox = New System.Windows.Forms.TextBox()
        Me.Tooltip = New Grasshopper.GUI.GH_TooltipComponent()
        Me.SuspendLayout()
        '
        'ContentBox
        '
        Me.ContentBox.AcceptsReturn = True
        Me.ContentBox.AcceptsTab = True
        Me.ContentBox.AllowDrop = True
        Me.ContentBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ContentBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContentBox.Location = New System.Drawing.Point(32, 32)
        Me.ContentBox.Multiline = True
        Me.ContentBox.Name = "ContentBox"
        Me.ContentBox.Size = New System.Drawing.Size(143, 100)
        Me.ContentBox.TabIndex = 0
        '
        'Tooltip
        '
        Me.Tooltip.Tag = Nothing
        Me.Tooltip.Target = Me
        '
        'GH_PanelEditorControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.ContentBox)
        Me.Name = "GH_PanelEditorControl"
        Me.Padding = New System.Windows.Forms.Padding(32)
        Me.Size = New System.Drawing.Size(207, 164)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ContentBox As System.Windows.Forms.TextBox
    Friend WithEvents Tooltip As GH_TooltipComponent

End Class

End Namespace
