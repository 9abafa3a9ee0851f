Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_MultilineStringEditor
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
        Me.components = New System.ComponentModel.Container
        Me.txtLines = New System.Windows.Forms.TextBox
        Me.tmlSelChecked = New System.Windows.Forms.Timer(Me.components)
        Me.pnlIcons = New Grasshopper.GUI.GH_DoubleBufferedPanel
        Me.tmrSelection = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'txtLines
        '
        Me.txtLines.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.txtLines.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtLines.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtLines.HideSelection = False
        Me.txtLines.Location = New System.Drawing.Point(22, 0)
        Me.txtLines.Multiline = True
        Me.txtLines.Name = "txtLines"
        Me.txtLines.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtLines.Size = New System.Drawing.Size(345, 238)
        Me.txtLines.TabIndex = 1
        Me.txtLines.WordWrap = False
        '
        'tmlSelChecked
        '
        Me.tmlSelChecked.Enabled = True
        Me.tmlSelChecked.Interval = 10
        '
        'pnlIcons
        '
        Me.pnlIcons.Dock = System.Windows.Forms.DockStyle.Left
        Me.pnlIcons.Location = New System.Drawing.Point(0, 0)
        Me.pnlIcons.Name = "pnlIcons"
        Me.pnlIcons.Size = New System.Drawing.Size(22, 238)
        Me.pnlIcons.TabIndex = 2
        '
        'tmrSelection
        '
        Me.tmrSelection.Interval = 10
        '
        'GH_MultilineStringEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.Controls.Add(Me.txtLines)
        Me.Controls.Add(Me.pnlIcons)
        Me.DoubleBuffered = True
        Me.Name = "GH_MultilineStringEditor"
        Me.Size = New System.Drawing.Size(367, 238)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtLines As System.Windows.Forms.TextBox
    Friend WithEvents tmlSelChecked As System.Windows.Forms.Timer
    Friend WithEvents pnlIcons As Grasshopper.GUI.GH_DoubleBufferedPanel
    Friend WithEvents tmrSelection As System.Windows.Forms.Timer

End Class
End Namespace
