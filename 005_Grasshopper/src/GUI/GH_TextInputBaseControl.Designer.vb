Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_TextInputBaseControl
    Inherits System.Windows.Forms.UserControl

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.panelInput = New System.Windows.Forms.Panel()
        Me.panelOK = New Grasshopper.GUI.GH_DoubleBufferedPanel()
        Me.panelCancel = New Grasshopper.GUI.GH_DoubleBufferedPanel()
        Me.textboxInput = New System.Windows.Forms.TextBox()
        Me.panelInput.SuspendLayout()
        Me.SuspendLayout()
        '
        'panelInput
        '
        Me.panelInput.BackColor = System.Drawing.SystemColors.Window
        Me.panelInput.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.panelInput.Controls.Add(Me.panelOK)
        Me.panelInput.Controls.Add(Me.panelCancel)
        Me.panelInput.Controls.Add(Me.textboxInput)
        Me.panelInput.Location = New System.Drawing.Point(35, 13)
        Me.panelInput.Name = "panelInput"
        Me.panelInput.Size = New System.Drawing.Size(217, 28)
        Me.panelInput.TabIndex = 0
        '
        'panelOK
        '
        Me.panelOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.panelOK.Location = New System.Drawing.Point(175, 0)
        Me.panelOK.Name = "panelOK"
        Me.panelOK.Size = New System.Drawing.Size(20, 26)
        Me.panelOK.TabIndex = 2
        '
        'panelCancel
        '
        Me.panelCancel.Dock = System.Windows.Forms.DockStyle.Right
        Me.panelCancel.Location = New System.Drawing.Point(195, 0)
        Me.panelCancel.Name = "panelCancel"
        Me.panelCancel.Size = New System.Drawing.Size(20, 26)
        Me.panelCancel.TabIndex = 1
        '
        'textboxInput
        '
        Me.textboxInput.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.textboxInput.Location = New System.Drawing.Point(3, 3)
        Me.textboxInput.Name = "textboxInput"
        Me.textboxInput.Size = New System.Drawing.Size(111, 13)
        Me.textboxInput.TabIndex = 0
        Me.textboxInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'GH_TextInputBaseControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.panelInput)
        Me.DoubleBuffered = True
        Me.Name = "GH_TextInputBaseControl"
        Me.Size = New System.Drawing.Size(298, 64)
        Me.panelInput.ResumeLayout(False)
        Me.panelInput.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents panelInput As System.Windows.Forms.Panel
    Friend WithEvents textboxInput As System.Windows.Forms.TextBox
    Friend WithEvents panelCancel As Grasshopper.GUI.GH_DoubleBufferedPanel
    Friend WithEvents panelOK As Grasshopper.GUI.GH_DoubleBufferedPanel

End Class
End Namespace
