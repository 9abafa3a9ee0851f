Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_GenericCapsulePaletteSettings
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
        Me.components = New System.ComponentModel.Container()
        Me.swatchEdge = New Grasshopper.GUI.GH_ColourSwatchControl()
        Me.swatchFill = New Grasshopper.GUI.GH_ColourSwatchControl()
        Me.swatchText = New Grasshopper.GUI.GH_ColourSwatchControl()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'swatchEdge
        '
        Me.swatchEdge.AllowDrop = True
        Me.swatchEdge.Colour = System.Drawing.Color.Purple
        Me.swatchEdge.Location = New System.Drawing.Point(0, 0)
        Me.swatchEdge.Name = "swatchEdge"
        Me.swatchEdge.Size = New System.Drawing.Size(20, 20)
        Me.swatchEdge.TabIndex = 0
        Me.ToolTip.SetToolTip(Me.swatchEdge, "Set the colour used to draw Edges")
        '
        'swatchFill
        '
        Me.swatchFill.AllowDrop = True
        Me.swatchFill.Colour = System.Drawing.Color.Thistle
        Me.swatchFill.Location = New System.Drawing.Point(0, 19)
        Me.swatchFill.Name = "swatchFill"
        Me.swatchFill.Size = New System.Drawing.Size(20, 20)
        Me.swatchFill.TabIndex = 1
        Me.ToolTip.SetToolTip(Me.swatchFill, "Set the colour used to draw fills")
        '
        'swatchText
        '
        Me.swatchText.AllowDrop = True
        Me.swatchText.Colour = System.Drawing.Color.DarkMagenta
        Me.swatchText.Location = New System.Drawing.Point(0, 38)
        Me.swatchText.Name = "swatchText"
        Me.swatchText.Size = New System.Drawing.Size(20, 20)
        Me.swatchText.TabIndex = 2
        Me.ToolTip.SetToolTip(Me.swatchText, "Set the colour used to draw text")
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 32000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'GH_GenericCapsulePaletteSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.swatchText)
        Me.Controls.Add(Me.swatchFill)
        Me.Controls.Add(Me.swatchEdge)
        Me.Name = "GH_GenericCapsulePaletteSettings"
        Me.Size = New System.Drawing.Size(293, 58)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents swatchEdge As GH_ColourSwatchControl
    Friend WithEvents swatchFill As GH_ColourSwatchControl
    Friend WithEvents swatchText As GH_ColourSwatchControl
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip

End Class
End Namespace
