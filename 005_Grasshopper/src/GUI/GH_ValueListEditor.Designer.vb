Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_ValueListEditor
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
        Me.ButtonPanel = New System.Windows.Forms.Panel()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelCutton = New System.Windows.Forms.Button()
        Me.ListTextBox = New System.Windows.Forms.TextBox()
        Me.ButtonPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonPanel
        '
        Me.ButtonPanel.Controls.Add(Me.OKButton)
        Me.ButtonPanel.Controls.Add(Me.CancelCutton)
        Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonPanel.Location = New System.Drawing.Point(0, 225)
        Me.ButtonPanel.Name = "ButtonPanel"
        Me.ButtonPanel.Padding = New System.Windows.Forms.Padding(0, 8, 5, 5)
        Me.ButtonPanel.Size = New System.Drawing.Size(462, 37)
        Me.ButtonPanel.TabIndex = 0
        '
        'OKButton
        '
        Me.OKButton.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.OKButton.Dock = System.Windows.Forms.DockStyle.Right
        Me.OKButton.Location = New System.Drawing.Point(297, 8)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(80, 24)
        Me.OKButton.TabIndex = 0
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'CancelCutton
        '
        Me.CancelCutton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelCutton.Dock = System.Windows.Forms.DockStyle.Right
        Me.CancelCutton.Location = New System.Drawing.Point(377, 8)
        Me.CancelCutton.Name = "CancelCutton"
        Me.CancelCutton.Size = New System.Drawing.Size(80, 24)
        Me.CancelCutton.TabIndex = 1
        Me.CancelCutton.Text = "Cancel"
        Me.CancelCutton.UseVisualStyleBackColor = True
        '
        'ListTextBox
        '
        Me.ListTextBox.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.ListTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListTextBox.Location = New System.Drawing.Point(0, 0)
        Me.ListTextBox.Multiline = True
        Me.ListTextBox.Name = "ListTextBox"
        Me.ListTextBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.ListTextBox.Size = New System.Drawing.Size(462, 225)
        Me.ListTextBox.TabIndex = 1
        '
        'GH_ValueListEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(462, 262)
        Me.Controls.Add(Me.ListTextBox)
        Me.Controls.Add(Me.ButtonPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(250, 300)
        Me.Name = "GH_ValueListEditor"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Value List Constants"
        Me.ButtonPanel.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents CancelCutton As System.Windows.Forms.Button
    Friend WithEvents ListTextBox As System.Windows.Forms.TextBox
End Class
End Namespace
