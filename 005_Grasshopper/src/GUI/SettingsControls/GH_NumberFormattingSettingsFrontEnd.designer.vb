Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_NumberFormattingSettingsFrontEnd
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
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.SliderENotationUpper = New Grasshopper.GUI.Base.GH_Slider()
        Me.SliderENotationLower = New Grasshopper.GUI.Base.GH_Slider()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Separator2 = New Grasshopper.GUI.GH_HorizontalSeparator()
        Me.SliderScientificDecimals = New Grasshopper.GUI.Base.GH_Slider()
        Me.labelScientificDecimals = New System.Windows.Forms.Label()
        Me.CheckPi = New System.Windows.Forms.CheckBox()
        Me.SliderDecimals = New Grasshopper.GUI.Base.GH_Slider()
        Me.CheckInteger = New System.Windows.Forms.CheckBox()
        Me.FormatIcon = New Grasshopper.GUI.GH_Label()
        Me.labelDecimals = New System.Windows.Forms.Label()
        Me.Separator1 = New Grasshopper.GUI.GH_HorizontalSeparator()
        Me.LabelWarning = New System.Windows.Forms.Label()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 3
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 79.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.SliderENotationUpper, 2, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.SliderENotationLower, 2, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.Label2, 1, 7)
        Me.TableLayoutPanel1.Controls.Add(Me.Label1, 1, 6)
        Me.TableLayoutPanel1.Controls.Add(Me.Separator2, 1, 5)
        Me.TableLayoutPanel1.Controls.Add(Me.SliderScientificDecimals, 2, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.labelScientificDecimals, 1, 4)
        Me.TableLayoutPanel1.Controls.Add(Me.CheckPi, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.SliderDecimals, 2, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.CheckInteger, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.FormatIcon, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.labelDecimals, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.Separator1, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.LabelWarning, 1, 8)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 9
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(319, 248)
        Me.TableLayoutPanel1.TabIndex = 2
        '
        'SliderENotationUpper
        '
        Me.SliderENotationUpper.ControlEdgeColour = System.Drawing.SystemColors.ControlText
        Me.SliderENotationUpper.ControlShadowColour = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.SliderENotationUpper.DecimalPlaces = 0
        Me.SliderENotationUpper.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SliderENotationUpper.DrawControlBorder = False
        Me.SliderENotationUpper.DrawControlShadows = False
        Me.SliderENotationUpper.FormatMask = "{0}"
        Me.SliderENotationUpper.GripBottomColour = System.Drawing.SystemColors.Window
        Me.SliderENotationUpper.GripDisplay = Grasshopper.GUI.Base.GH_SliderGripDisplay.Numeric
        Me.SliderENotationUpper.GripEdgeColour = System.Drawing.SystemColors.ControlText
        Me.SliderENotationUpper.GripTopColour = System.Drawing.SystemColors.Window
        Me.SliderENotationUpper.Location = New System.Drawing.Point(103, 152)
        Me.SliderENotationUpper.Margin = New System.Windows.Forms.Padding(0)
        Me.SliderENotationUpper.Maximum = New Decimal(New Integer() {12, 0, 0, 0})
        Me.SliderENotationUpper.Minimum = New Decimal(New Integer() {2, 0, 0, 0})
        Me.SliderENotationUpper.Name = "SliderENotationUpper"
        Me.SliderENotationUpper.Padding = New System.Windows.Forms.Padding(2)
        Me.SliderENotationUpper.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
        Me.SliderENotationUpper.RailDarkColour = System.Drawing.SystemColors.ControlDark
        Me.SliderENotationUpper.RailDisplay = Grasshopper.GUI.Base.GH_SliderRailDisplay.Simple
        Me.SliderENotationUpper.RailEmptyColour = System.Drawing.SystemColors.Control
        Me.SliderENotationUpper.RailFullColour = System.Drawing.SystemColors.Highlight
        Me.SliderENotationUpper.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
        Me.SliderENotationUpper.ShowTextInputOnDoubleClick = False
        Me.SliderENotationUpper.ShowTextInputOnKeyDown = False
        Me.SliderENotationUpper.Size = New System.Drawing.Size(216, 24)
        Me.SliderENotationUpper.TabIndex = 20
        Me.SliderENotationUpper.TextColour = System.Drawing.SystemColors.ControlText
        Me.SliderENotationUpper.TickCount = 11
        Me.SliderENotationUpper.TickDisplay = Grasshopper.GUI.Base.GH_SliderTickDisplay.Simple
        Me.SliderENotationUpper.TickFrequency = 5
        Me.ToolTip.SetToolTip(Me.SliderENotationUpper, "Power of ten at which decimal formatting gives way to E-Notation for large number" &
        "s")
        Me.SliderENotationUpper.Type = Grasshopper.GUI.Base.GH_SliderAccuracy.Integer
        Me.SliderENotationUpper.Value = New Decimal(New Integer() {6, 0, 0, 0})
        '
        'SliderENotationLower
        '
        Me.SliderENotationLower.ControlEdgeColour = System.Drawing.SystemColors.ControlText
        Me.SliderENotationLower.ControlShadowColour = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.SliderENotationLower.DecimalPlaces = 0
        Me.SliderENotationLower.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SliderENotationLower.DrawControlBorder = False
        Me.SliderENotationLower.DrawControlShadows = False
        Me.SliderENotationLower.FormatMask = "-{0}"
        Me.SliderENotationLower.GripBottomColour = System.Drawing.SystemColors.Window
        Me.SliderENotationLower.GripDisplay = Grasshopper.GUI.Base.GH_SliderGripDisplay.Numeric
        Me.SliderENotationLower.GripEdgeColour = System.Drawing.SystemColors.ControlText
        Me.SliderENotationLower.GripTopColour = System.Drawing.SystemColors.Window
        Me.SliderENotationLower.Location = New System.Drawing.Point(103, 128)
        Me.SliderENotationLower.Margin = New System.Windows.Forms.Padding(0)
        Me.SliderENotationLower.Maximum = New Decimal(New Integer() {12, 0, 0, 0})
        Me.SliderENotationLower.Minimum = New Decimal(New Integer() {2, 0, 0, 0})
        Me.SliderENotationLower.Name = "SliderENotationLower"
        Me.SliderENotationLower.Padding = New System.Windows.Forms.Padding(2)
        Me.SliderENotationLower.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
        Me.SliderENotationLower.RailDarkColour = System.Drawing.SystemColors.ControlDark
        Me.SliderENotationLower.RailDisplay = Grasshopper.GUI.Base.GH_SliderRailDisplay.Simple
        Me.SliderENotationLower.RailEmptyColour = System.Drawing.SystemColors.Control
        Me.SliderENotationLower.RailFullColour = System.Drawing.SystemColors.Highlight
        Me.SliderENotationLower.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
        Me.SliderENotationLower.ShowTextInputOnDoubleClick = False
        Me.SliderENotationLower.ShowTextInputOnKeyDown = False
        Me.SliderENotationLower.Size = New System.Drawing.Size(216, 24)
        Me.SliderENotationLower.TabIndex = 19
        Me.SliderENotationLower.TextColour = System.Drawing.SystemColors.ControlText
        Me.SliderENotationLower.TickCount = 11
        Me.SliderENotationLower.TickDisplay = Grasshopper.GUI.Base.GH_SliderTickDisplay.Simple
        Me.SliderENotationLower.TickFrequency = 5
        Me.ToolTip.SetToolTip(Me.SliderENotationLower, "Power of ten at which decimal formatting gives way to E-Notation for small number" &
        "s")
        Me.SliderENotationLower.Type = Grasshopper.GUI.Base.GH_SliderAccuracy.Integer
        Me.SliderENotationLower.Value = New Decimal(New Integer() {5, 0, 0, 0})
        '
        'Label2
        '
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label2.Location = New System.Drawing.Point(25, 153)
        Me.Label2.Margin = New System.Windows.Forms.Padding(1)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(77, 22)
        Me.Label2.TabIndex = 18
        Me.Label2.Text = "E - Upper"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Label1
        '
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Location = New System.Drawing.Point(25, 129)
        Me.Label1.Margin = New System.Windows.Forms.Padding(1)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 22)
        Me.Label1.TabIndex = 17
        Me.Label1.Text = "E - Lower"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Separator2
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.Separator2, 2)
        Me.Separator2.DisplayMode = Grasshopper.GUI.GH_SeparatorDisplay.EtchedFading
        Me.Separator2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Separator2.Location = New System.Drawing.Point(24, 112)
        Me.Separator2.Margin = New System.Windows.Forms.Padding(0)
        Me.Separator2.Name = "Separator2"
        Me.Separator2.Size = New System.Drawing.Size(295, 16)
        Me.Separator2.TabIndex = 12
        '
        'SliderScientificDecimals
        '
        Me.SliderScientificDecimals.ControlEdgeColour = System.Drawing.SystemColors.ControlText
        Me.SliderScientificDecimals.ControlShadowColour = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.SliderScientificDecimals.DecimalPlaces = 0
        Me.SliderScientificDecimals.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SliderScientificDecimals.DrawControlBorder = False
        Me.SliderScientificDecimals.DrawControlShadows = False
        Me.SliderScientificDecimals.FormatMask = "{0}"
        Me.SliderScientificDecimals.GripBottomColour = System.Drawing.SystemColors.Window
        Me.SliderScientificDecimals.GripDisplay = Grasshopper.GUI.Base.GH_SliderGripDisplay.Numeric
        Me.SliderScientificDecimals.GripEdgeColour = System.Drawing.SystemColors.ControlText
        Me.SliderScientificDecimals.GripTopColour = System.Drawing.SystemColors.Window
        Me.SliderScientificDecimals.Location = New System.Drawing.Point(103, 88)
        Me.SliderScientificDecimals.Margin = New System.Windows.Forms.Padding(0)
        Me.SliderScientificDecimals.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.SliderScientificDecimals.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.SliderScientificDecimals.Name = "SliderScientificDecimals"
        Me.SliderScientificDecimals.Padding = New System.Windows.Forms.Padding(2)
        Me.SliderScientificDecimals.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
        Me.SliderScientificDecimals.RailDarkColour = System.Drawing.SystemColors.ControlDark
        Me.SliderScientificDecimals.RailDisplay = Grasshopper.GUI.Base.GH_SliderRailDisplay.Simple
        Me.SliderScientificDecimals.RailEmptyColour = System.Drawing.SystemColors.Control
        Me.SliderScientificDecimals.RailFullColour = System.Drawing.SystemColors.Highlight
        Me.SliderScientificDecimals.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
        Me.SliderScientificDecimals.ShowTextInputOnDoubleClick = True
        Me.SliderScientificDecimals.ShowTextInputOnKeyDown = True
        Me.SliderScientificDecimals.Size = New System.Drawing.Size(216, 24)
        Me.SliderScientificDecimals.TabIndex = 11
        Me.SliderScientificDecimals.TextColour = System.Drawing.SystemColors.ControlText
        Me.SliderScientificDecimals.TickCount = 10
        Me.SliderScientificDecimals.TickDisplay = Grasshopper.GUI.Base.GH_SliderTickDisplay.Simple
        Me.SliderScientificDecimals.TickFrequency = 9
        Me.ToolTip.SetToolTip(Me.SliderScientificDecimals, "Number of decimals to use in E-notation formatting")
        Me.SliderScientificDecimals.Type = Grasshopper.GUI.Base.GH_SliderAccuracy.Integer
        Me.SliderScientificDecimals.Value = New Decimal(New Integer() {3, 0, 0, 0})
        '
        'labelScientificDecimals
        '
        Me.labelScientificDecimals.Dock = System.Windows.Forms.DockStyle.Fill
        Me.labelScientificDecimals.Location = New System.Drawing.Point(25, 89)
        Me.labelScientificDecimals.Margin = New System.Windows.Forms.Padding(1)
        Me.labelScientificDecimals.Name = "labelScientificDecimals"
        Me.labelScientificDecimals.Size = New System.Drawing.Size(77, 22)
        Me.labelScientificDecimals.TabIndex = 10
        Me.labelScientificDecimals.Text = "E - Decimals"
        Me.labelScientificDecimals.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CheckPi
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.CheckPi, 2)
        Me.CheckPi.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CheckPi.Location = New System.Drawing.Point(29, 24)
        Me.CheckPi.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.CheckPi.Name = "CheckPi"
        Me.CheckPi.Size = New System.Drawing.Size(290, 24)
        Me.CheckPi.TabIndex = 7
        Me.CheckPi.Text = "Special case Pi"
        Me.ToolTip.SetToolTip(Me.CheckPi, "Multiples of 0.5×Pi will be displayed as such")
        Me.CheckPi.UseVisualStyleBackColor = True
        '
        'SliderDecimals
        '
        Me.SliderDecimals.ControlEdgeColour = System.Drawing.SystemColors.ControlText
        Me.SliderDecimals.ControlShadowColour = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.SliderDecimals.DecimalPlaces = 0
        Me.SliderDecimals.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SliderDecimals.DrawControlBorder = False
        Me.SliderDecimals.DrawControlShadows = False
        Me.SliderDecimals.FormatMask = "{0}"
        Me.SliderDecimals.GripBottomColour = System.Drawing.SystemColors.Window
        Me.SliderDecimals.GripDisplay = Grasshopper.GUI.Base.GH_SliderGripDisplay.Numeric
        Me.SliderDecimals.GripEdgeColour = System.Drawing.SystemColors.ControlText
        Me.SliderDecimals.GripTopColour = System.Drawing.SystemColors.Window
        Me.SliderDecimals.Location = New System.Drawing.Point(103, 64)
        Me.SliderDecimals.Margin = New System.Windows.Forms.Padding(0)
        Me.SliderDecimals.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.SliderDecimals.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.SliderDecimals.Name = "SliderDecimals"
        Me.SliderDecimals.Padding = New System.Windows.Forms.Padding(2)
        Me.SliderDecimals.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
        Me.SliderDecimals.RailDarkColour = System.Drawing.SystemColors.ControlDark
        Me.SliderDecimals.RailDisplay = Grasshopper.GUI.Base.GH_SliderRailDisplay.Simple
        Me.SliderDecimals.RailEmptyColour = System.Drawing.SystemColors.Control
        Me.SliderDecimals.RailFullColour = System.Drawing.SystemColors.Highlight
        Me.SliderDecimals.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
        Me.SliderDecimals.ShowTextInputOnDoubleClick = True
        Me.SliderDecimals.ShowTextInputOnKeyDown = True
        Me.SliderDecimals.Size = New System.Drawing.Size(216, 24)
        Me.SliderDecimals.TabIndex = 5
        Me.SliderDecimals.TextColour = System.Drawing.SystemColors.ControlText
        Me.SliderDecimals.TickCount = 10
        Me.SliderDecimals.TickDisplay = Grasshopper.GUI.Base.GH_SliderTickDisplay.Simple
        Me.SliderDecimals.TickFrequency = 9
        Me.ToolTip.SetToolTip(Me.SliderDecimals, "Number of decimals to use in regular formatting")
        Me.SliderDecimals.Type = Grasshopper.GUI.Base.GH_SliderAccuracy.Integer
        Me.SliderDecimals.Value = New Decimal(New Integer() {6, 0, 0, 0})
        '
        'CheckInteger
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.CheckInteger, 2)
        Me.CheckInteger.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CheckInteger.Location = New System.Drawing.Point(29, 0)
        Me.CheckInteger.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.CheckInteger.Name = "CheckInteger"
        Me.CheckInteger.Size = New System.Drawing.Size(290, 24)
        Me.CheckInteger.TabIndex = 0
        Me.CheckInteger.Text = "Special case integers"
        Me.ToolTip.SetToolTip(Me.CheckInteger, "Numbers close to integers will be displayed as such")
        Me.CheckInteger.UseVisualStyleBackColor = True
        '
        'FormatIcon
        '
        Me.FormatIcon.Image = My.Resources.Res_GUI.FormattingSettings_24x24
        Me.FormatIcon.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.FormatIcon.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FormatIcon.Location = New System.Drawing.Point(0, 0)
        Me.FormatIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.FormatIcon.Name = "FormatIcon"
        Me.FormatIcon.Size = New System.Drawing.Size(24, 24)
        Me.FormatIcon.TabIndex = 6
        '
        'labelDecimals
        '
        Me.labelDecimals.Dock = System.Windows.Forms.DockStyle.Fill
        Me.labelDecimals.Location = New System.Drawing.Point(25, 65)
        Me.labelDecimals.Margin = New System.Windows.Forms.Padding(1)
        Me.labelDecimals.Name = "labelDecimals"
        Me.labelDecimals.Size = New System.Drawing.Size(77, 22)
        Me.labelDecimals.TabIndex = 8
        Me.labelDecimals.Text = "D - Decimals"
        Me.labelDecimals.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'Separator1
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.Separator1, 2)
        Me.Separator1.DisplayMode = Grasshopper.GUI.GH_SeparatorDisplay.EtchedFading
        Me.Separator1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Separator1.Location = New System.Drawing.Point(24, 48)
        Me.Separator1.Margin = New System.Windows.Forms.Padding(0)
        Me.Separator1.Name = "Separator1"
        Me.Separator1.Size = New System.Drawing.Size(295, 16)
        Me.Separator1.TabIndex = 9
        '
        'LabelWarning
        '
        Me.TableLayoutPanel1.SetColumnSpan(Me.LabelWarning, 2)
        Me.LabelWarning.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelWarning.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.LabelWarning.Location = New System.Drawing.Point(29, 181)
        Me.LabelWarning.Margin = New System.Windows.Forms.Padding(5)
        Me.LabelWarning.Name = "LabelWarning"
        Me.LabelWarning.Size = New System.Drawing.Size(285, 62)
        Me.LabelWarning.TabIndex = 15
        Me.LabelWarning.Text = "Changes to formatting will not take effect until the solution is recomputed."
        Me.LabelWarning.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 33000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'GH_NumberFormattingSettingsFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "GH_NumberFormattingSettingsFrontEnd"
        Me.Size = New System.Drawing.Size(319, 248)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents SliderDecimals As Base.GH_Slider
    Friend WithEvents CheckInteger As CheckBox
    Friend WithEvents FormatIcon As GH_Label
    Friend WithEvents ToolTip As ToolTip
    Friend WithEvents CheckPi As CheckBox
    Friend WithEvents labelDecimals As Label
    Friend WithEvents Separator1 As GH_HorizontalSeparator
    Friend WithEvents labelScientificDecimals As Label
    Friend WithEvents SliderScientificDecimals As Base.GH_Slider
    Friend WithEvents Separator2 As GH_HorizontalSeparator
    Friend WithEvents LabelWarning As Label
    Friend WithEvents Label2 As Label
    Friend WithEvents Label1 As Label
    Friend WithEvents SliderENotationLower As Base.GH_Slider
    Friend WithEvents SliderENotationUpper As Base.GH_Slider
    Friend WithEvents GH_Label1 As GH_Label
    Friend WithEvents GH_Label2 As GH_Label
End Class
End Namespace
