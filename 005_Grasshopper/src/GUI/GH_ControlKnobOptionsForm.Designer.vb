Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_ControlKnobOptionsForm
  Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code"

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
    Me.components = New System.ComponentModel.Container()
    Me.ButtonPanel = New System.Windows.Forms.Panel()
    Me.btnOK = New System.Windows.Forms.Button()
    Me.btnCancel = New System.Windows.Forms.Button()
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.GH_HorizontalSeparator2 = New Grasshopper.GUI.GH_HorizontalSeparator()
    Me.FullTurnScroller = New Grasshopper.GUI.GH_DigitScroller()
    Me.FullTurnLabel = New System.Windows.Forms.Label()
    Me.ValueScroller = New Grasshopper.GUI.GH_DigitScroller()
    Me.ValueLabel = New System.Windows.Forms.Label()
    Me.MaximumScroller = New Grasshopper.GUI.GH_DigitScroller()
    Me.MaximumLabel = New System.Windows.Forms.Label()
    Me.MinimumLabel = New System.Windows.Forms.Label()
    Me.DisplayTextBox = New System.Windows.Forms.TextBox()
    Me.DisplayLabel = New System.Windows.Forms.Label()
    Me.NameLabel = New System.Windows.Forms.Label()
    Me.NameTextBox = New System.Windows.Forms.TextBox()
    Me.GH_HorizontalSeparator1 = New Grasshopper.GUI.GH_HorizontalSeparator()
    Me.LimitBox = New System.Windows.Forms.CheckBox()
    Me.MinimumScroller = New Grasshopper.GUI.GH_DigitScroller()
    Me.DecimalSlider = New Grasshopper.GUI.GH_Slider()
    Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
    Me.ButtonPanel.SuspendLayout()
    Me.TableLayoutPanel1.SuspendLayout()
    Me.SuspendLayout()
    '
    'ButtonPanel
    '
    Me.ButtonPanel.Controls.Add(Me.btnOK)
    Me.ButtonPanel.Controls.Add(Me.btnCancel)
    Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.ButtonPanel.Location = New System.Drawing.Point(0, 255)
    Me.ButtonPanel.Name = "ButtonPanel"
    Me.ButtonPanel.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Me.ButtonPanel.Size = New System.Drawing.Size(234, 32)
    Me.ButtonPanel.TabIndex = 0
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(74, 8)
    Me.btnOK.Name = "btnOK"
    Me.btnOK.Size = New System.Drawing.Size(80, 24)
    Me.btnOK.TabIndex = 1
    Me.btnOK.Text = "OK"
    Me.btnOK.UseVisualStyleBackColor = True
    '
    'btnCancel
    '
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnCancel.Location = New System.Drawing.Point(154, 8)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(80, 24)
    Me.btnCancel.TabIndex = 0
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'TableLayoutPanel1
    '
    Me.TableLayoutPanel1.ColumnCount = 2
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 67.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.Controls.Add(Me.Label1, 0, 5)
    Me.TableLayoutPanel1.Controls.Add(Me.GH_HorizontalSeparator2, 0, 7)
    Me.TableLayoutPanel1.Controls.Add(Me.FullTurnScroller, 1, 3)
    Me.TableLayoutPanel1.Controls.Add(Me.FullTurnLabel, 0, 3)
    Me.TableLayoutPanel1.Controls.Add(Me.ValueScroller, 1, 4)
    Me.TableLayoutPanel1.Controls.Add(Me.ValueLabel, 0, 4)
    Me.TableLayoutPanel1.Controls.Add(Me.MaximumScroller, 1, 10)
    Me.TableLayoutPanel1.Controls.Add(Me.MaximumLabel, 0, 10)
    Me.TableLayoutPanel1.Controls.Add(Me.MinimumLabel, 0, 9)
    Me.TableLayoutPanel1.Controls.Add(Me.DisplayTextBox, 1, 1)
    Me.TableLayoutPanel1.Controls.Add(Me.DisplayLabel, 0, 1)
    Me.TableLayoutPanel1.Controls.Add(Me.NameLabel, 0, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.NameTextBox, 1, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.GH_HorizontalSeparator1, 0, 2)
    Me.TableLayoutPanel1.Controls.Add(Me.LimitBox, 1, 8)
    Me.TableLayoutPanel1.Controls.Add(Me.MinimumScroller, 1, 9)
    Me.TableLayoutPanel1.Controls.Add(Me.DecimalSlider, 1, 5)
    Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    Me.TableLayoutPanel1.RowCount = 12
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.Size = New System.Drawing.Size(234, 255)
    Me.TableLayoutPanel1.TabIndex = 1
    '
    'Label1
    '
    Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Label1.Location = New System.Drawing.Point(1, 111)
    Me.Label1.Margin = New System.Windows.Forms.Padding(1, 1, 1, 1)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(65, 20)
    Me.Label1.TabIndex = 15
    Me.Label1.Text = "Decimals"
    Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'GH_HorizontalSeparator2
    '
    Me.TableLayoutPanel1.SetColumnSpan(Me.GH_HorizontalSeparator2, 2)
    Me.GH_HorizontalSeparator2.DisplayMode = Grasshopper.GUI.GH_SeparatorDisplay.EtchedFading
    Me.GH_HorizontalSeparator2.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GH_HorizontalSeparator2.Location = New System.Drawing.Point(0, 154)
    Me.GH_HorizontalSeparator2.Margin = New System.Windows.Forms.Padding(0)
    Me.GH_HorizontalSeparator2.Name = "GH_HorizontalSeparator2"
    Me.GH_HorizontalSeparator2.Size = New System.Drawing.Size(234, 22)
    Me.GH_HorizontalSeparator2.TabIndex = 14
    '
    'FullTurnScroller
    '
    Me.FullTurnScroller.AllowRadixDrag = False
    Me.FullTurnScroller.AllowTextInput = True
    Me.FullTurnScroller.DecimalPlaces = 2
    Me.FullTurnScroller.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.FullTurnScroller.Digits = 9
    Me.FullTurnScroller.Dock = System.Windows.Forms.DockStyle.Fill
    Me.FullTurnScroller.Location = New System.Drawing.Point(68, 67)
    Me.FullTurnScroller.Margin = New System.Windows.Forms.Padding(1, 1, 1, 1)
    Me.FullTurnScroller.MaximumValue = New Decimal(New Integer() {1000000, 0, 0, 0})
    Me.FullTurnScroller.MinimumValue = New Decimal(New Integer() {1, 0, 0, 65536})
    Me.FullTurnScroller.Name = "FullTurnScroller"
    Me.FullTurnScroller.Prefix = ""
    Me.FullTurnScroller.Radix = 7
    Me.FullTurnScroller.ShowTextInputOnDoubleClick = True
    Me.FullTurnScroller.ShowTextInputOnKeyDown = True
    Me.FullTurnScroller.Size = New System.Drawing.Size(165, 20)
    Me.FullTurnScroller.Suffix = Nothing
    Me.FullTurnScroller.TabIndex = 13
    Me.ToolTip.SetToolTip(Me.FullTurnScroller, "Total range of a full turn")
    Me.FullTurnScroller.Value = New Decimal(New Integer() {100, 0, 0, 131072})
    '
    'FullTurnLabel
    '
    Me.FullTurnLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.FullTurnLabel.Location = New System.Drawing.Point(1, 67)
    Me.FullTurnLabel.Margin = New System.Windows.Forms.Padding(1, 1, 1, 1)
    Me.FullTurnLabel.Name = "FullTurnLabel"
    Me.FullTurnLabel.Size = New System.Drawing.Size(65, 20)
    Me.FullTurnLabel.TabIndex = 12
    Me.FullTurnLabel.Text = "Range"
    Me.FullTurnLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'ValueScroller
    '
    Me.ValueScroller.AllowRadixDrag = False
    Me.ValueScroller.AllowTextInput = True
    Me.ValueScroller.DecimalPlaces = 2
    Me.ValueScroller.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.ValueScroller.Digits = 9
    Me.ValueScroller.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ValueScroller.Location = New System.Drawing.Point(68, 89)
    Me.ValueScroller.Margin = New System.Windows.Forms.Padding(1, 1, 1, 1)
    Me.ValueScroller.MaximumValue = New Decimal(New Integer() {-1, -1, -1, 0})
    Me.ValueScroller.MinimumValue = New Decimal(New Integer() {-1, -1, -1, Integer.MinValue})
    Me.ValueScroller.Name = "ValueScroller"
    Me.ValueScroller.Prefix = ""
    Me.ValueScroller.Radix = 7
    Me.ValueScroller.ShowTextInputOnDoubleClick = True
    Me.ValueScroller.ShowTextInputOnKeyDown = True
    Me.ValueScroller.Size = New System.Drawing.Size(165, 20)
    Me.ValueScroller.Suffix = Nothing
    Me.ValueScroller.TabIndex = 11
    Me.ToolTip.SetToolTip(Me.ValueScroller, "Value of knob")
    Me.ValueScroller.Value = New Decimal(New Integer() {0, 0, 0, 131072})
    '
    'ValueLabel
    '
    Me.ValueLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ValueLabel.Location = New System.Drawing.Point(1, 89)
    Me.ValueLabel.Margin = New System.Windows.Forms.Padding(1, 1, 1, 1)
    Me.ValueLabel.Name = "ValueLabel"
    Me.ValueLabel.Size = New System.Drawing.Size(65, 20)
    Me.ValueLabel.TabIndex = 10
    Me.ValueLabel.Text = "Value"
    Me.ValueLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'MaximumScroller
    '
    Me.MaximumScroller.AllowRadixDrag = False
    Me.MaximumScroller.AllowTextInput = True
    Me.MaximumScroller.DecimalPlaces = 2
    Me.MaximumScroller.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.MaximumScroller.Digits = 9
    Me.MaximumScroller.Dock = System.Windows.Forms.DockStyle.Fill
    Me.MaximumScroller.Location = New System.Drawing.Point(68, 221)
    Me.MaximumScroller.Margin = New System.Windows.Forms.Padding(1, 1, 1, 1)
    Me.MaximumScroller.MaximumValue = New Decimal(New Integer() {-1, -1, -1, 0})
    Me.MaximumScroller.MinimumValue = New Decimal(New Integer() {-1, -1, -1, Integer.MinValue})
    Me.MaximumScroller.Name = "MaximumScroller"
    Me.MaximumScroller.Prefix = ""
    Me.MaximumScroller.Radix = 7
    Me.MaximumScroller.ShowTextInputOnDoubleClick = True
    Me.MaximumScroller.ShowTextInputOnKeyDown = True
    Me.MaximumScroller.Size = New System.Drawing.Size(165, 20)
    Me.MaximumScroller.Suffix = Nothing
    Me.MaximumScroller.TabIndex = 9
    Me.ToolTip.SetToolTip(Me.MaximumScroller, "Highest allowed value")
    Me.MaximumScroller.Value = New Decimal(New Integer() {1000, 0, 0, 131072})
    '
    'MaximumLabel
    '
    Me.MaximumLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.MaximumLabel.Location = New System.Drawing.Point(1, 221)
    Me.MaximumLabel.Margin = New System.Windows.Forms.Padding(1, 1, 1, 1)
    Me.MaximumLabel.Name = "MaximumLabel"
    Me.MaximumLabel.Size = New System.Drawing.Size(65, 20)
    Me.MaximumLabel.TabIndex = 8
    Me.MaximumLabel.Text = "Maximum"
    Me.MaximumLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'MinimumLabel
    '
    Me.MinimumLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.MinimumLabel.Location = New System.Drawing.Point(1, 199)
    Me.MinimumLabel.Margin = New System.Windows.Forms.Padding(1, 1, 1, 1)
    Me.MinimumLabel.Name = "MinimumLabel"
    Me.MinimumLabel.Size = New System.Drawing.Size(65, 20)
    Me.MinimumLabel.TabIndex = 7
    Me.MinimumLabel.Text = "Minimum"
    Me.MinimumLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'DisplayTextBox
    '
    Me.DisplayTextBox.Dock = System.Windows.Forms.DockStyle.Fill
    Me.DisplayTextBox.Location = New System.Drawing.Point(67, 23)
    Me.DisplayTextBox.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
    Me.DisplayTextBox.Name = "DisplayTextBox"
    Me.DisplayTextBox.Size = New System.Drawing.Size(167, 20)
    Me.DisplayTextBox.TabIndex = 3
    Me.DisplayTextBox.Text = "{0}"
    Me.DisplayTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    Me.ToolTip.SetToolTip(Me.DisplayTextBox, "Display format of value (the {0} is the placeholder for the value)")
    '
    'DisplayLabel
    '
    Me.DisplayLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.DisplayLabel.Location = New System.Drawing.Point(1, 23)
    Me.DisplayLabel.Margin = New System.Windows.Forms.Padding(1, 1, 1, 1)
    Me.DisplayLabel.Name = "DisplayLabel"
    Me.DisplayLabel.Size = New System.Drawing.Size(65, 20)
    Me.DisplayLabel.TabIndex = 1
    Me.DisplayLabel.Text = "Display"
    Me.DisplayLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'NameLabel
    '
    Me.NameLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.NameLabel.Location = New System.Drawing.Point(1, 1)
    Me.NameLabel.Margin = New System.Windows.Forms.Padding(1, 1, 1, 1)
    Me.NameLabel.Name = "NameLabel"
    Me.NameLabel.Size = New System.Drawing.Size(65, 20)
    Me.NameLabel.TabIndex = 0
    Me.NameLabel.Text = "Name"
    Me.NameLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'NameTextBox
    '
    Me.NameTextBox.Dock = System.Windows.Forms.DockStyle.Fill
    Me.NameTextBox.Location = New System.Drawing.Point(67, 1)
    Me.NameTextBox.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
    Me.NameTextBox.Name = "NameTextBox"
    Me.NameTextBox.Size = New System.Drawing.Size(167, 20)
    Me.NameTextBox.TabIndex = 2
    Me.NameTextBox.Text = "Knob"
    Me.NameTextBox.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    Me.ToolTip.SetToolTip(Me.NameTextBox, "Name of control knob")
    '
    'GH_HorizontalSeparator1
    '
    Me.TableLayoutPanel1.SetColumnSpan(Me.GH_HorizontalSeparator1, 2)
    Me.GH_HorizontalSeparator1.DisplayMode = Grasshopper.GUI.GH_SeparatorDisplay.EtchedFading
    Me.GH_HorizontalSeparator1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GH_HorizontalSeparator1.Location = New System.Drawing.Point(0, 44)
    Me.GH_HorizontalSeparator1.Margin = New System.Windows.Forms.Padding(0)
    Me.GH_HorizontalSeparator1.Name = "GH_HorizontalSeparator1"
    Me.GH_HorizontalSeparator1.Size = New System.Drawing.Size(234, 22)
    Me.GH_HorizontalSeparator1.TabIndex = 4
    '
    'LimitBox
    '
    Me.LimitBox.AutoSize = True
    Me.LimitBox.Dock = System.Windows.Forms.DockStyle.Fill
    Me.LimitBox.Location = New System.Drawing.Point(69, 178)
    Me.LimitBox.Margin = New System.Windows.Forms.Padding(2, 2, 2, 2)
    Me.LimitBox.Name = "LimitBox"
    Me.LimitBox.Size = New System.Drawing.Size(163, 18)
    Me.LimitBox.TabIndex = 5
    Me.LimitBox.Text = "Limit Knob value"
    Me.ToolTip.SetToolTip(Me.LimitBox, "When checked, the knob value will be limited to a custom domain")
    Me.LimitBox.UseVisualStyleBackColor = True
    '
    'MinimumScroller
    '
    Me.MinimumScroller.AllowRadixDrag = False
    Me.MinimumScroller.AllowTextInput = True
    Me.MinimumScroller.DecimalPlaces = 2
    Me.MinimumScroller.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.MinimumScroller.Digits = 9
    Me.MinimumScroller.Dock = System.Windows.Forms.DockStyle.Fill
    Me.MinimumScroller.Location = New System.Drawing.Point(68, 199)
    Me.MinimumScroller.Margin = New System.Windows.Forms.Padding(1, 1, 1, 1)
    Me.MinimumScroller.MaximumValue = New Decimal(New Integer() {-1, -1, -1, 0})
    Me.MinimumScroller.MinimumValue = New Decimal(New Integer() {-1, -1, -1, Integer.MinValue})
    Me.MinimumScroller.Name = "MinimumScroller"
    Me.MinimumScroller.Prefix = ""
    Me.MinimumScroller.Radix = 7
    Me.MinimumScroller.ShowTextInputOnDoubleClick = True
    Me.MinimumScroller.ShowTextInputOnKeyDown = True
    Me.MinimumScroller.Size = New System.Drawing.Size(165, 20)
    Me.MinimumScroller.Suffix = Nothing
    Me.MinimumScroller.TabIndex = 6
    Me.ToolTip.SetToolTip(Me.MinimumScroller, "Lowest allowed value")
    Me.MinimumScroller.Value = New Decimal(New Integer() {0, 0, 0, 131072})
    '
    'DecimalSlider
    '
    Me.DecimalSlider.ControlEdgeColour = System.Drawing.SystemColors.ControlText
    Me.DecimalSlider.ControlShadowColour = System.Drawing.Color.FromArgb(30, 0, 0, 0)
    Me.DecimalSlider.DecimalPlaces = 0
    Me.DecimalSlider.Dock = System.Windows.Forms.DockStyle.Fill
    Me.DecimalSlider.DrawControlBorder = True
    Me.DecimalSlider.DrawControlShadows = True
    Me.DecimalSlider.FormatMask = "{0}"
    Me.DecimalSlider.GripBottomColour = System.Drawing.SystemColors.Window
    Me.DecimalSlider.GripDisplay = Grasshopper.GUI.Base.GH_SliderGripDisplay.Numeric
    Me.DecimalSlider.GripEdgeColour = System.Drawing.SystemColors.ControlText
    Me.DecimalSlider.GripTopColour = System.Drawing.SystemColors.Window
    Me.DecimalSlider.Location = New System.Drawing.Point(68, 111)
    Me.DecimalSlider.Margin = New System.Windows.Forms.Padding(1, 1, 1, 1)
    Me.DecimalSlider.Maximum = New Decimal(New Integer() {6, 0, 0, 0})
    Me.DecimalSlider.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
    Me.DecimalSlider.Name = "DecimalSlider"
    Me.DecimalSlider.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
    Me.DecimalSlider.RailDarkColour = System.Drawing.SystemColors.ControlDark
    Me.DecimalSlider.RailDisplay = Grasshopper.GUI.Base.GH_SliderRailDisplay.Etched
    Me.DecimalSlider.RailEmptyColour = System.Drawing.SystemColors.Control
    Me.DecimalSlider.RailFullColour = System.Drawing.SystemColors.Highlight
    Me.DecimalSlider.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
    Me.DecimalSlider.ShowTextInputOnDoubleClick = True
    Me.DecimalSlider.ShowTextInputOnKeyDown = True
    Me.DecimalSlider.Size = New System.Drawing.Size(165, 20)
    Me.DecimalSlider.TabIndex = 16
    Me.DecimalSlider.TextColour = System.Drawing.SystemColors.ControlText
    Me.DecimalSlider.TickCount = 7
    Me.DecimalSlider.TickDisplay = Grasshopper.GUI.Base.GH_SliderTickDisplay.Simple
    Me.DecimalSlider.TickFrequency = 3
    Me.DecimalSlider.Type = Grasshopper.GUI.Base.GH_SliderAccuracy.[Integer]
    Me.DecimalSlider.Value = New Decimal(New Integer() {2, 0, 0, 0})
    '
    'ToolTip
    '
    Me.ToolTip.AutoPopDelay = 32000
    Me.ToolTip.InitialDelay = 500
    Me.ToolTip.ReshowDelay = 100
    '
    'GH_ControlKnobOptionsForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(234, 287)
    Me.Controls.Add(Me.TableLayoutPanel1)
    Me.Controls.Add(Me.ButtonPanel)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(245, 284)
    Me.Name = "GH_ControlKnobOptionsForm"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Control Knob Settings"
    Me.ButtonPanel.ResumeLayout(False)
    Me.TableLayoutPanel1.ResumeLayout(False)
    Me.TableLayoutPanel1.PerformLayout()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents NameLabel As System.Windows.Forms.Label
  Friend WithEvents DisplayLabel As System.Windows.Forms.Label
  Friend WithEvents NameTextBox As System.Windows.Forms.TextBox
  Friend WithEvents DisplayTextBox As System.Windows.Forms.TextBox
  Friend WithEvents GH_HorizontalSeparator1 As Grasshopper.GUI.GH_HorizontalSeparator
  Friend WithEvents LimitBox As System.Windows.Forms.CheckBox
  Friend WithEvents MinimumScroller As Grasshopper.GUI.GH_DigitScroller
  Friend WithEvents MaximumLabel As System.Windows.Forms.Label
  Friend WithEvents MinimumLabel As System.Windows.Forms.Label
  Friend WithEvents MaximumScroller As Grasshopper.GUI.GH_DigitScroller
  Friend WithEvents ValueScroller As Grasshopper.GUI.GH_DigitScroller
  Friend WithEvents ValueLabel As System.Windows.Forms.Label
  Friend WithEvents FullTurnScroller As GH_DigitScroller
  Friend WithEvents FullTurnLabel As Label
  Friend WithEvents GH_HorizontalSeparator2 As GH_HorizontalSeparator
  Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
  Private components As System.ComponentModel.IContainer
  Friend WithEvents Label1 As Label
  Friend WithEvents DecimalSlider As GH_Slider
#End Region
End Class
End Namespace
