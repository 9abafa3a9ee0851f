Imports Grasshopper.GUI.Base

Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_ZuiZoomFrontEnd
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
        Me.ZuiSlider = New Grasshopper.GUI.Base.GH_Slider()
        Me.LayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.ZuiLabel = New System.Windows.Forms.Label()
        Me.LayoutPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ZuiSlider
        '
        Me.ZuiSlider.ControlEdgeColour = System.Drawing.SystemColors.ControlText
        Me.ZuiSlider.ControlShadowColour = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ZuiSlider.DecimalPlaces = 2
        Me.ZuiSlider.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ZuiSlider.DrawControlBorder = True
        Me.ZuiSlider.DrawControlShadows = True
        Me.ZuiSlider.FormatMask = "{0} %"
        Me.ZuiSlider.GripBottomColour = System.Drawing.SystemColors.Window
        Me.ZuiSlider.GripDisplay = Grasshopper.GUI.Base.GH_SliderGripDisplay.Numeric
        Me.ZuiSlider.GripEdgeColour = System.Drawing.SystemColors.ControlText
        Me.ZuiSlider.GripTopColour = System.Drawing.SystemColors.Window
        Me.ZuiSlider.Location = New System.Drawing.Point(0, 50)
        Me.ZuiSlider.Margin = New System.Windows.Forms.Padding(0)
        Me.ZuiSlider.Maximum = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.ZuiSlider.Minimum = New Decimal(New Integer() {100, 0, 0, 0})
        Me.ZuiSlider.Name = "ZuiSlider"
        Me.ZuiSlider.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
        Me.ZuiSlider.RailDarkColour = System.Drawing.SystemColors.ControlDark
        Me.ZuiSlider.RailDisplay = Grasshopper.GUI.Base.GH_SliderRailDisplay.None
        Me.ZuiSlider.RailEmptyColour = System.Drawing.SystemColors.Control
        Me.ZuiSlider.RailFullColour = System.Drawing.SystemColors.Highlight
        Me.ZuiSlider.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
        Me.ZuiSlider.ShowTextInputOnDoubleClick = True
        Me.ZuiSlider.ShowTextInputOnKeyDown = True
        Me.ZuiSlider.Size = New System.Drawing.Size(340, 24)
        Me.ZuiSlider.TabIndex = 0
        Me.ZuiSlider.TextColour = System.Drawing.SystemColors.ControlText
        Me.ZuiSlider.TickCount = 11
        Me.ZuiSlider.TickDisplay = Grasshopper.GUI.Base.GH_SliderTickDisplay.None
        Me.ZuiSlider.TickFrequency = 5
        Me.ZuiSlider.Type = Grasshopper.GUI.Base.GH_SliderAccuracy.Integer
        Me.ZuiSlider.Value = New Decimal(New Integer() {300, 0, 0, 0})
        '
        'LayoutPanel
        '
        Me.LayoutPanel.ColumnCount = 1
        Me.LayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.LayoutPanel.Controls.Add(Me.ZuiSlider, 0, 1)
        Me.LayoutPanel.Controls.Add(Me.ZuiLabel, 0, 0)
        Me.LayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutPanel.Location = New System.Drawing.Point(0, 0)
        Me.LayoutPanel.Name = "LayoutPanel"
        Me.LayoutPanel.RowCount = 3
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50.0!))
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.LayoutPanel.Size = New System.Drawing.Size(340, 80)
        Me.LayoutPanel.TabIndex = 1
        '
        'ZuiLabel
        '
        Me.ZuiLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ZuiLabel.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.ZuiLabel.Location = New System.Drawing.Point(3, 0)
        Me.ZuiLabel.Name = "ZuiLabel"
        Me.ZuiLabel.Size = New System.Drawing.Size(334, 50)
        Me.ZuiLabel.TabIndex = 1
        Me.ZuiLabel.Text = "Set the zoom level at which Canvas ZUI elements are shown/hidden."
        Me.ZuiLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GH_ZuiZoomFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.LayoutPanel)
        Me.Name = "GH_ZuiZoomFrontEnd"
        Me.Size = New System.Drawing.Size(340, 80)
        Me.LayoutPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ZuiSlider As GH_Slider
    Friend WithEvents LayoutPanel As TableLayoutPanel
    Friend WithEvents ZuiLabel As Label
End Class
End Namespace
