Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_RemoteSliderControl
    Inherits System.Windows.Forms.UserControl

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
        Me.lblTag = New System.Windows.Forms.Label
        Me.sldSlider = New Grasshopper.GUI.GH_Slider_Obsolete
        Me.SuspendLayout()
        '
        'lblTag
        '
        Me.lblTag.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblTag.Location = New System.Drawing.Point(0, 0)
        Me.lblTag.Name = "lblTag"
        Me.lblTag.Size = New System.Drawing.Size(70, 20)
        Me.lblTag.TabIndex = 0
        Me.lblTag.Text = "<NickName>"
        Me.lblTag.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'sldSlider
        '
        Me.sldSlider.DisplayFormat = "{0}"
        Me.sldSlider.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sldSlider.DrawRail = True
        Me.sldSlider.GripBackColor = System.Drawing.SystemColors.ControlLight
        Me.sldSlider.GripForeColor = System.Drawing.SystemColors.WindowText
        Me.sldSlider.Location = New System.Drawing.Point(70, 0)
        Me.sldSlider.Max = 1
        Me.sldSlider.Min = 0
        Me.sldSlider.Name = "sldSlider"
        Me.sldSlider.NumericFormat = "##0.00"
        Me.sldSlider.Size = New System.Drawing.Size(158, 20)
        Me.sldSlider.TabIndex = 1
        Me.sldSlider.TextInputMode = Grasshopper.GUI.GH_SliderInputMode.All
        Me.sldSlider.TickFrequency = 10
        Me.sldSlider.Value = 0.5
        Me.sldSlider.ValueF = 0.5!
        '
        'GH_RemoteSliderControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.sldSlider)
        Me.Controls.Add(Me.lblTag)
        Me.DoubleBuffered = True
        Me.Name = "GH_RemoteSliderControl"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.Size = New System.Drawing.Size(228, 22)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents lblTag As System.Windows.Forms.Label
    Friend WithEvents sldSlider As GH_Slider_Obsolete
End Class
End Namespace
