Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_NumberSliderPopup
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
        Me.components = New System.ComponentModel.Container()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.lblAccuracy = New System.Windows.Forms.Label()
        Me.lblDigits = New System.Windows.Forms.Label()
        Me.grpType = New System.Windows.Forms.GroupBox()
        Me.tblType = New System.Windows.Forms.TableLayoutPanel()
        Me.sldDigits = New Grasshopper.GUI.GH_Slider()
        Me.tblRounding = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlOddRounding = New Grasshopper.GUI.GH_DoubleBufferedPanel()
        Me.pnlEvenRounding = New Grasshopper.GUI.GH_DoubleBufferedPanel()
        Me.pnlIntegerRounding = New Grasshopper.GUI.GH_DoubleBufferedPanel()
        Me.pnlFloatRounding = New Grasshopper.GUI.GH_DoubleBufferedPanel()
        Me.grpDomain = New System.Windows.Forms.GroupBox()
        Me.tblDomain = New System.Windows.Forms.TableLayoutPanel()
        Me.numRange = New Grasshopper.GUI.GH_DigitScroller()
        Me.numUpper = New Grasshopper.GUI.GH_DigitScroller()
        Me.numLower = New Grasshopper.GUI.GH_DigitScroller()
        Me.grpValue = New System.Windows.Forms.GroupBox()
        Me.tblValue = New System.Windows.Forms.TableLayoutPanel()
        Me.numValue = New Grasshopper.GUI.GH_DigitScroller()
        Me.sldValue = New Grasshopper.GUI.GH_Slider()
        Me.pnSep1 = New System.Windows.Forms.Panel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.grpProp = New System.Windows.Forms.GroupBox()
        Me.tblPropLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.cmbGripStyle = New System.Windows.Forms.ComboBox()
        Me.labelGripStyle = New System.Windows.Forms.Label()
        Me.txtExpression = New System.Windows.Forms.TextBox()
        Me.lblExpression = New System.Windows.Forms.Label()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel2.SuspendLayout()
        Me.grpType.SuspendLayout()
        Me.tblType.SuspendLayout()
        Me.tblRounding.SuspendLayout()
        Me.grpDomain.SuspendLayout()
        Me.tblDomain.SuspendLayout()
        Me.grpValue.SuspendLayout()
        Me.tblValue.SuspendLayout()
        Me.grpProp.SuspendLayout()
        Me.tblPropLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(103, 8)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 24)
        Me.btnOK.TabIndex = 10
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.btnOK)
        Me.Panel2.Controls.Add(Me.btnCancel)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel2.Location = New System.Drawing.Point(5, 363)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.Panel2.Size = New System.Drawing.Size(263, 32)
        Me.Panel2.TabIndex = 9
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnCancel.Location = New System.Drawing.Point(183, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.TabIndex = 11
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'lblAccuracy
        '
        Me.lblAccuracy.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblAccuracy.Location = New System.Drawing.Point(1, 1)
        Me.lblAccuracy.Margin = New System.Windows.Forms.Padding(1)
        Me.lblAccuracy.Name = "lblAccuracy"
        Me.lblAccuracy.Size = New System.Drawing.Size(86, 24)
        Me.lblAccuracy.TabIndex = 4
        Me.lblAccuracy.Text = "Rounding"
        Me.lblAccuracy.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDigits
        '
        Me.lblDigits.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDigits.Location = New System.Drawing.Point(1, 27)
        Me.lblDigits.Margin = New System.Windows.Forms.Padding(1)
        Me.lblDigits.Name = "lblDigits"
        Me.lblDigits.Size = New System.Drawing.Size(86, 26)
        Me.lblDigits.TabIndex = 12
        Me.lblDigits.Text = "Digits"
        Me.lblDigits.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grpType
        '
        Me.grpType.Controls.Add(Me.tblType)
        Me.grpType.Dock = System.Windows.Forms.DockStyle.Top
        Me.grpType.Location = New System.Drawing.Point(5, 103)
        Me.grpType.Name = "grpType"
        Me.grpType.Padding = New System.Windows.Forms.Padding(5)
        Me.grpType.Size = New System.Drawing.Size(263, 80)
        Me.grpType.TabIndex = 100
        Me.grpType.TabStop = False
        Me.grpType.Text = "Slider accuracy"
        '
        'tblType
        '
        Me.tblType.ColumnCount = 2
        Me.tblType.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
        Me.tblType.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 65.0!))
        Me.tblType.Controls.Add(Me.lblDigits, 0, 1)
        Me.tblType.Controls.Add(Me.lblAccuracy, 0, 0)
        Me.tblType.Controls.Add(Me.sldDigits, 1, 1)
        Me.tblType.Controls.Add(Me.tblRounding, 1, 0)
        Me.tblType.Dock = System.Windows.Forms.DockStyle.Top
        Me.tblType.Location = New System.Drawing.Point(5, 18)
        Me.tblType.Name = "tblType"
        Me.tblType.RowCount = 2
        Me.tblType.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tblType.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.tblType.Size = New System.Drawing.Size(253, 54)
        Me.tblType.TabIndex = 100
        '
        'sldDigits
        '
        Me.sldDigits.ControlEdgeColour = System.Drawing.SystemColors.ControlText
        Me.sldDigits.ControlShadowColour = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.sldDigits.DecimalPlaces = 2
        Me.sldDigits.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sldDigits.DrawControlBorder = False
        Me.sldDigits.DrawControlShadows = False
        Me.sldDigits.FormatMask = "{0}"
        Me.sldDigits.GripBottomColour = System.Drawing.SystemColors.Window
        Me.sldDigits.GripDisplay = Grasshopper.GUI.Base.GH_SliderGripDisplay.Numeric
        Me.sldDigits.GripEdgeColour = System.Drawing.SystemColors.ControlText
        Me.sldDigits.GripTopColour = System.Drawing.SystemColors.Window
        Me.sldDigits.Location = New System.Drawing.Point(91, 29)
        Me.sldDigits.Maximum = New Decimal(New Integer() {6, 0, 0, 0})
        Me.sldDigits.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.sldDigits.Name = "sldDigits"
        Me.sldDigits.Padding = New System.Windows.Forms.Padding(0, 2, 1, 2)
        Me.sldDigits.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
        Me.sldDigits.RailDarkColour = System.Drawing.SystemColors.ControlDark
        Me.sldDigits.RailDisplay = Grasshopper.GUI.Base.GH_SliderRailDisplay.Simple
        Me.sldDigits.RailEmptyColour = System.Drawing.SystemColors.Control
        Me.sldDigits.RailFullColour = System.Drawing.SystemColors.Highlight
        Me.sldDigits.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
        Me.sldDigits.ShowTextInputOnDoubleClick = True
        Me.sldDigits.ShowTextInputOnKeyDown = True
        Me.sldDigits.Size = New System.Drawing.Size(159, 22)
        Me.sldDigits.TabIndex = 4
        Me.sldDigits.TextColour = System.Drawing.SystemColors.ControlText
        Me.sldDigits.TickCount = 7
        Me.sldDigits.TickDisplay = Grasshopper.GUI.Base.GH_SliderTickDisplay.Simple
        Me.sldDigits.TickFrequency = 5
        Me.ToolTip.SetToolTip(Me.sldDigits, "Number of decimal places for floating point sliders")
        Me.sldDigits.Type = Grasshopper.GUI.Base.GH_SliderAccuracy.Integer
        Me.sldDigits.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'tblRounding
        '
        Me.tblRounding.ColumnCount = 4
        Me.tblRounding.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tblRounding.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tblRounding.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tblRounding.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tblRounding.Controls.Add(Me.pnlOddRounding, 3, 0)
        Me.tblRounding.Controls.Add(Me.pnlEvenRounding, 2, 0)
        Me.tblRounding.Controls.Add(Me.pnlIntegerRounding, 1, 0)
        Me.tblRounding.Controls.Add(Me.pnlFloatRounding, 0, 0)
        Me.tblRounding.Location = New System.Drawing.Point(88, 0)
        Me.tblRounding.Margin = New System.Windows.Forms.Padding(0)
        Me.tblRounding.Name = "tblRounding"
        Me.tblRounding.RowCount = 1
        Me.tblRounding.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblRounding.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tblRounding.Size = New System.Drawing.Size(165, 26)
        Me.tblRounding.TabIndex = 16
        '
        'pnlOddRounding
        '
        Me.pnlOddRounding.Location = New System.Drawing.Point(123, 0)
        Me.pnlOddRounding.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlOddRounding.Name = "pnlOddRounding"
        Me.pnlOddRounding.Size = New System.Drawing.Size(41, 26)
        Me.pnlOddRounding.TabIndex = 3
        Me.ToolTip.SetToolTip(Me.pnlOddRounding, "Odd numbers")
        '
        'pnlEvenRounding
        '
        Me.pnlEvenRounding.Location = New System.Drawing.Point(82, 0)
        Me.pnlEvenRounding.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlEvenRounding.Name = "pnlEvenRounding"
        Me.pnlEvenRounding.Size = New System.Drawing.Size(41, 26)
        Me.pnlEvenRounding.TabIndex = 2
        Me.ToolTip.SetToolTip(Me.pnlEvenRounding, "Even numbers")
        '
        'pnlIntegerRounding
        '
        Me.pnlIntegerRounding.Location = New System.Drawing.Point(41, 0)
        Me.pnlIntegerRounding.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlIntegerRounding.Name = "pnlIntegerRounding"
        Me.pnlIntegerRounding.Size = New System.Drawing.Size(41, 26)
        Me.pnlIntegerRounding.TabIndex = 1
        Me.ToolTip.SetToolTip(Me.pnlIntegerRounding, "Integer numbers")
        '
        'pnlFloatRounding
        '
        Me.pnlFloatRounding.Location = New System.Drawing.Point(0, 0)
        Me.pnlFloatRounding.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlFloatRounding.Name = "pnlFloatRounding"
        Me.pnlFloatRounding.Size = New System.Drawing.Size(41, 26)
        Me.pnlFloatRounding.TabIndex = 0
        Me.ToolTip.SetToolTip(Me.pnlFloatRounding, "Floating Point numbers")
        '
        'grpDomain
        '
        Me.grpDomain.Controls.Add(Me.tblDomain)
        Me.grpDomain.Dock = System.Windows.Forms.DockStyle.Top
        Me.grpDomain.Location = New System.Drawing.Point(5, 193)
        Me.grpDomain.Name = "grpDomain"
        Me.grpDomain.Padding = New System.Windows.Forms.Padding(5)
        Me.grpDomain.Size = New System.Drawing.Size(263, 89)
        Me.grpDomain.TabIndex = 12
        Me.grpDomain.TabStop = False
        Me.grpDomain.Text = "Numeric domain"
        '
        'tblDomain
        '
        Me.tblDomain.ColumnCount = 1
        Me.tblDomain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblDomain.Controls.Add(Me.numRange, 0, 2)
        Me.tblDomain.Controls.Add(Me.numUpper, 0, 1)
        Me.tblDomain.Controls.Add(Me.numLower, 0, 0)
        Me.tblDomain.Dock = System.Windows.Forms.DockStyle.Top
        Me.tblDomain.Location = New System.Drawing.Point(5, 18)
        Me.tblDomain.Name = "tblDomain"
        Me.tblDomain.RowCount = 3
        Me.tblDomain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblDomain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblDomain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblDomain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblDomain.Size = New System.Drawing.Size(253, 66)
        Me.tblDomain.TabIndex = 0
        '
        'numRange
        '
        Me.numRange.AllowRadixDrag = False
        Me.numRange.AllowTextInput = True
        Me.numRange.BackColor = System.Drawing.SystemColors.Control
        Me.numRange.DecimalPlaces = 2
        Me.numRange.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
        Me.numRange.Digits = 12
        Me.numRange.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numRange.Location = New System.Drawing.Point(0, 44)
        Me.numRange.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.numRange.MaximumValue = New Decimal(New Integer() {-1, -1, -1, 0})
        Me.numRange.MinimumValue = New Decimal(New Integer() {-1, -1, -1, -2147483648})
        Me.numRange.Name = "numRange"
        Me.numRange.Prefix = "Range"
        Me.numRange.Radix = 10
        Me.numRange.ShowTextInputOnDoubleClick = True
        Me.numRange.ShowTextInputOnKeyDown = True
        Me.numRange.Size = New System.Drawing.Size(253, 20)
        Me.numRange.Suffix = Nothing
        Me.numRange.TabIndex = 7
        Me.ToolTip.SetToolTip(Me.numRange, "Length of slider range (Max - Min)")
        Me.numRange.Value = New Decimal(New Integer() {0, 0, 0, 131072})
        '
        'numUpper
        '
        Me.numUpper.AllowRadixDrag = False
        Me.numUpper.AllowTextInput = True
        Me.numUpper.BackColor = System.Drawing.SystemColors.Control
        Me.numUpper.DecimalPlaces = 2
        Me.numUpper.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
        Me.numUpper.Digits = 12
        Me.numUpper.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numUpper.Location = New System.Drawing.Point(0, 22)
        Me.numUpper.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.numUpper.MaximumValue = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.numUpper.MinimumValue = New Decimal(New Integer() {999999, 0, 0, -2147483648})
        Me.numUpper.Name = "numUpper"
        Me.numUpper.Prefix = "Max"
        Me.numUpper.Radix = 10
        Me.numUpper.ShowTextInputOnDoubleClick = True
        Me.numUpper.ShowTextInputOnKeyDown = True
        Me.numUpper.Size = New System.Drawing.Size(253, 20)
        Me.numUpper.Suffix = Nothing
        Me.numUpper.TabIndex = 6
        Me.ToolTip.SetToolTip(Me.numUpper, "Maximum limit of slider range")
        Me.numUpper.Value = New Decimal(New Integer() {0, 0, 0, 131072})
        '
        'numLower
        '
        Me.numLower.AllowRadixDrag = False
        Me.numLower.AllowTextInput = True
        Me.numLower.BackColor = System.Drawing.SystemColors.Control
        Me.numLower.DecimalPlaces = 2
        Me.numLower.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
        Me.numLower.Digits = 12
        Me.numLower.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numLower.Location = New System.Drawing.Point(0, 0)
        Me.numLower.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.numLower.MaximumValue = New Decimal(New Integer() {999999, 0, 0, 0})
        Me.numLower.MinimumValue = New Decimal(New Integer() {1000000, 0, 0, -2147483648})
        Me.numLower.Name = "numLower"
        Me.numLower.Prefix = "Min"
        Me.numLower.Radix = 10
        Me.numLower.ShowTextInputOnDoubleClick = True
        Me.numLower.ShowTextInputOnKeyDown = True
        Me.numLower.Size = New System.Drawing.Size(253, 20)
        Me.numLower.Suffix = Nothing
        Me.numLower.TabIndex = 5
        Me.ToolTip.SetToolTip(Me.numLower, "Minimum limit of slider range")
        Me.numLower.Value = New Decimal(New Integer() {0, 0, 0, 131072})
        '
        'grpValue
        '
        Me.grpValue.Controls.Add(Me.tblValue)
        Me.grpValue.Dock = System.Windows.Forms.DockStyle.Top
        Me.grpValue.Location = New System.Drawing.Point(5, 292)
        Me.grpValue.Name = "grpValue"
        Me.grpValue.Padding = New System.Windows.Forms.Padding(5)
        Me.grpValue.Size = New System.Drawing.Size(263, 71)
        Me.grpValue.TabIndex = 13
        Me.grpValue.TabStop = False
        Me.grpValue.Text = "Numeric value"
        '
        'tblValue
        '
        Me.tblValue.ColumnCount = 1
        Me.tblValue.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblValue.Controls.Add(Me.numValue, 0, 0)
        Me.tblValue.Controls.Add(Me.sldValue, 0, 1)
        Me.tblValue.Dock = System.Windows.Forms.DockStyle.Top
        Me.tblValue.Location = New System.Drawing.Point(5, 18)
        Me.tblValue.Name = "tblValue"
        Me.tblValue.RowCount = 2
        Me.tblValue.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblValue.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblValue.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblValue.Size = New System.Drawing.Size(253, 44)
        Me.tblValue.TabIndex = 0
        '
        'numValue
        '
        Me.numValue.AllowRadixDrag = False
        Me.numValue.AllowTextInput = True
        Me.numValue.BackColor = System.Drawing.SystemColors.Control
        Me.numValue.DecimalPlaces = 2
        Me.numValue.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
        Me.numValue.Digits = 12
        Me.numValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numValue.Location = New System.Drawing.Point(0, 0)
        Me.numValue.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.numValue.MaximumValue = New Decimal(New Integer() {-1, -1, -1, 0})
        Me.numValue.MinimumValue = New Decimal(New Integer() {-1, -1, -1, -2147483648})
        Me.numValue.Name = "numValue"
        Me.numValue.Prefix = ""
        Me.numValue.Radix = 10
        Me.numValue.ShowTextInputOnDoubleClick = True
        Me.numValue.ShowTextInputOnKeyDown = True
        Me.numValue.Size = New System.Drawing.Size(253, 20)
        Me.numValue.Suffix = Nothing
        Me.numValue.TabIndex = 8
        Me.numValue.Value = New Decimal(New Integer() {0, 0, 0, 131072})
        '
        'sldValue
        '
        Me.sldValue.ControlEdgeColour = System.Drawing.SystemColors.ControlText
        Me.sldValue.ControlShadowColour = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.sldValue.DecimalPlaces = 2
        Me.sldValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sldValue.DrawControlBorder = True
        Me.sldValue.DrawControlShadows = True
        Me.sldValue.FormatMask = "{0}"
        Me.sldValue.GripBottomColour = System.Drawing.SystemColors.Window
        Me.sldValue.GripDisplay = Grasshopper.GUI.Base.GH_SliderGripDisplay.Numeric
        Me.sldValue.GripEdgeColour = System.Drawing.SystemColors.ControlText
        Me.sldValue.GripTopColour = System.Drawing.SystemColors.Window
        Me.sldValue.Location = New System.Drawing.Point(0, 22)
        Me.sldValue.Margin = New System.Windows.Forms.Padding(0)
        Me.sldValue.Maximum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.sldValue.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.sldValue.Name = "sldValue"
        Me.sldValue.Padding = New System.Windows.Forms.Padding(2)
        Me.sldValue.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
        Me.sldValue.RailDarkColour = System.Drawing.SystemColors.ControlDark
        Me.sldValue.RailDisplay = Grasshopper.GUI.Base.GH_SliderRailDisplay.Simple
        Me.sldValue.RailEmptyColour = System.Drawing.SystemColors.Control
        Me.sldValue.RailFullColour = System.Drawing.SystemColors.Highlight
        Me.sldValue.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
        Me.sldValue.ShowTextInputOnDoubleClick = True
        Me.sldValue.ShowTextInputOnKeyDown = True
        Me.sldValue.Size = New System.Drawing.Size(253, 22)
        Me.sldValue.TabIndex = 9
        Me.sldValue.TextColour = System.Drawing.SystemColors.ControlText
        Me.sldValue.TickCount = 21
        Me.sldValue.TickDisplay = Grasshopper.GUI.Base.GH_SliderTickDisplay.Simple
        Me.sldValue.TickFrequency = 5
        Me.sldValue.Type = Grasshopper.GUI.Base.GH_SliderAccuracy.Float
        Me.sldValue.Value = New Decimal(New Integer() {25, 0, 0, 131072})
        '
        'pnSep1
        '
        Me.pnSep1.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnSep1.Location = New System.Drawing.Point(5, 183)
        Me.pnSep1.Name = "pnSep1"
        Me.pnSep1.Size = New System.Drawing.Size(263, 10)
        Me.pnSep1.TabIndex = 14
        '
        'Panel1
        '
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(5, 282)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(263, 10)
        Me.Panel1.TabIndex = 15
        '
        'grpProp
        '
        Me.grpProp.Controls.Add(Me.tblPropLayout)
        Me.grpProp.Dock = System.Windows.Forms.DockStyle.Top
        Me.grpProp.Location = New System.Drawing.Point(5, 5)
        Me.grpProp.Name = "grpProp"
        Me.grpProp.Size = New System.Drawing.Size(263, 88)
        Me.grpProp.TabIndex = 100
        Me.grpProp.TabStop = False
        Me.grpProp.Text = "Properties"
        '
        'tblPropLayout
        '
        Me.tblPropLayout.ColumnCount = 2
        Me.tblPropLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
        Me.tblPropLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 65.0!))
        Me.tblPropLayout.Controls.Add(Me.cmbGripStyle, 1, 2)
        Me.tblPropLayout.Controls.Add(Me.labelGripStyle, 0, 2)
        Me.tblPropLayout.Controls.Add(Me.txtExpression, 1, 1)
        Me.tblPropLayout.Controls.Add(Me.lblExpression, 0, 1)
        Me.tblPropLayout.Controls.Add(Me.lblName, 0, 0)
        Me.tblPropLayout.Controls.Add(Me.txtName, 1, 0)
        Me.tblPropLayout.Dock = System.Windows.Forms.DockStyle.Top
        Me.tblPropLayout.Location = New System.Drawing.Point(3, 16)
        Me.tblPropLayout.Name = "tblPropLayout"
        Me.tblPropLayout.RowCount = 3
        Me.tblPropLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblPropLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblPropLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblPropLayout.Size = New System.Drawing.Size(257, 66)
        Me.tblPropLayout.TabIndex = 100
        '
        'cmbGripStyle
        '
        Me.cmbGripStyle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmbGripStyle.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbGripStyle.FormattingEnabled = True
        Me.cmbGripStyle.Items.AddRange(New Object() {"Shape", "Shape & Text", "Box & Text"})
        Me.cmbGripStyle.Location = New System.Drawing.Point(89, 44)
        Me.cmbGripStyle.Margin = New System.Windows.Forms.Padding(0)
        Me.cmbGripStyle.Name = "cmbGripStyle"
        Me.cmbGripStyle.Size = New System.Drawing.Size(168, 21)
        Me.cmbGripStyle.TabIndex = 3
        '
        'labelGripStyle
        '
        Me.labelGripStyle.Dock = System.Windows.Forms.DockStyle.Fill
        Me.labelGripStyle.Location = New System.Drawing.Point(1, 45)
        Me.labelGripStyle.Margin = New System.Windows.Forms.Padding(1)
        Me.labelGripStyle.Name = "labelGripStyle"
        Me.labelGripStyle.Size = New System.Drawing.Size(87, 20)
        Me.labelGripStyle.TabIndex = 15
        Me.labelGripStyle.Text = "Grip Style"
        Me.labelGripStyle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtExpression
        '
        Me.txtExpression.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtExpression.Location = New System.Drawing.Point(89, 22)
        Me.txtExpression.Margin = New System.Windows.Forms.Padding(0)
        Me.txtExpression.Name = "txtExpression"
        Me.txtExpression.Size = New System.Drawing.Size(168, 20)
        Me.txtExpression.TabIndex = 2
        Me.txtExpression.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip.SetToolTip(Me.txtExpression, "Expression to post-process slider value")
        '
        'lblExpression
        '
        Me.lblExpression.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblExpression.Location = New System.Drawing.Point(1, 23)
        Me.lblExpression.Margin = New System.Windows.Forms.Padding(1)
        Me.lblExpression.Name = "lblExpression"
        Me.lblExpression.Size = New System.Drawing.Size(87, 20)
        Me.lblExpression.TabIndex = 12
        Me.lblExpression.Text = "Expression"
        Me.lblExpression.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblName
        '
        Me.lblName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblName.Location = New System.Drawing.Point(1, 1)
        Me.lblName.Margin = New System.Windows.Forms.Padding(1)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(87, 20)
        Me.lblName.TabIndex = 4
        Me.lblName.Text = "Name"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtName
        '
        Me.txtName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtName.Location = New System.Drawing.Point(89, 0)
        Me.txtName.Margin = New System.Windows.Forms.Padding(0)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(168, 20)
        Me.txtName.TabIndex = 1
        Me.ToolTip.SetToolTip(Me.txtName, "Name of slider")
        '
        'Panel3
        '
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel3.Location = New System.Drawing.Point(5, 93)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(263, 10)
        Me.Panel3.TabIndex = 100
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 32000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'GH_NumberSliderPopup
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(273, 400)
        Me.Controls.Add(Me.grpValue)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.grpDomain)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.pnSep1)
        Me.Controls.Add(Me.grpType)
        Me.Controls.Add(Me.Panel3)
        Me.Controls.Add(Me.grpProp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.HelpButton = True
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(260, 130)
        Me.Name = "GH_NumberSliderPopup"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Slider:"
        Me.Panel2.ResumeLayout(False)
        Me.grpType.ResumeLayout(False)
        Me.tblType.ResumeLayout(False)
        Me.tblRounding.ResumeLayout(False)
        Me.grpDomain.ResumeLayout(False)
        Me.tblDomain.ResumeLayout(False)
        Me.grpValue.ResumeLayout(False)
        Me.tblValue.ResumeLayout(False)
        Me.grpProp.ResumeLayout(False)
        Me.tblPropLayout.ResumeLayout(False)
        Me.tblPropLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents lblAccuracy As System.Windows.Forms.Label
    Friend WithEvents lblDigits As System.Windows.Forms.Label
    Friend WithEvents grpType As System.Windows.Forms.GroupBox
    Friend WithEvents tblType As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents grpDomain As System.Windows.Forms.GroupBox
    Friend WithEvents tblDomain As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents grpValue As System.Windows.Forms.GroupBox
    Friend WithEvents tblValue As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnSep1 As System.Windows.Forms.Panel
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents sldDigits As Grasshopper.GUI.GH_Slider
    Friend WithEvents sldValue As Grasshopper.GUI.GH_Slider
    Friend WithEvents numLower As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents numUpper As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents numRange As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents numValue As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents grpProp As System.Windows.Forms.GroupBox
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents tblPropLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblExpression As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents txtExpression As System.Windows.Forms.TextBox
    Friend WithEvents labelGripStyle As System.Windows.Forms.Label
    Friend WithEvents cmbGripStyle As System.Windows.Forms.ComboBox
    Friend WithEvents tblRounding As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnlOddRounding As Grasshopper.GUI.GH_DoubleBufferedPanel
    Friend WithEvents pnlEvenRounding As Grasshopper.GUI.GH_DoubleBufferedPanel
    Friend WithEvents pnlIntegerRounding As Grasshopper.GUI.GH_DoubleBufferedPanel
    Friend WithEvents pnlFloatRounding As Grasshopper.GUI.GH_DoubleBufferedPanel
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
End Class
End Namespace
