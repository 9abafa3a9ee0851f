Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_TextBoxWithDefault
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
        Me.TextBox = New System.Windows.Forms.TextBox()
        Me.pnlDefault = New System.Windows.Forms.Panel()
        Me.SuspendLayout()
        '
        'TextBox
        '
        Me.TextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TextBox.Location = New System.Drawing.Point(0, 0)
        Me.TextBox.Name = "TextBox"
        Me.TextBox.Size = New System.Drawing.Size(216, 20)
        Me.TextBox.TabIndex = 0
        '
        'pnlDefault
        '
        Me.pnlDefault.BackColor = System.Drawing.SystemColors.Window
        Me.pnlDefault.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlDefault.Location = New System.Drawing.Point(0, 0)
        Me.pnlDefault.Name = "pnlDefault"
        Me.pnlDefault.Size = New System.Drawing.Size(40, 43)
        Me.pnlDefault.TabIndex = 1
        '
        'GH_TextBoxWithDefault
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.pnlDefault)
        Me.Controls.Add(Me.TextBox)
        Me.Name = "GH_TextBoxWithDefault"
        Me.Size = New System.Drawing.Size(216, 85)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Public WithEvents TextBox As System.Windows.Forms.TextBox
    Friend WithEvents pnlDefault As System.Windows.Forms.Panel

End Class
End Namespace
