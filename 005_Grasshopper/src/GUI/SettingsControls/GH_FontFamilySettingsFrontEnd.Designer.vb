Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_FontFamilySettingsFrontEnd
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
        Me.FontPicker = New Grasshopper.GUI.GH_FontControl()
        Me.SuspendLayout()
        '
        'FontPicker
        '
        Me.FontPicker.AllowFamilyOverride = True
        Me.FontPicker.AllowSizeOverride = False
        Me.FontPicker.AllowStyleOverride = False
        Me.FontPicker.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.FontPicker.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FontPicker.Location = New System.Drawing.Point(0, 0)
        Me.FontPicker.Margin = New System.Windows.Forms.Padding(0)
        Me.FontPicker.Name = "FontPicker"
        Me.FontPicker.Size = New System.Drawing.Size(553, 138)
        Me.FontPicker.TabIndex = 0
        '
        'GH_FontFamilySettingsFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.FontPicker)
        Me.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
        Me.Name = "GH_FontFamilySettingsFrontEnd"
        Me.Size = New System.Drawing.Size(500, 100)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FontPicker As GH_FontControl
End Class
End Namespace
