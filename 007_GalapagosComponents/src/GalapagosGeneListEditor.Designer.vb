<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GalapagosGeneListEditor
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
        Me.ButtonPanel = New System.Windows.Forms.Panel
        Me.ButtonOK = New System.Windows.Forms.Button
        Me.ButtonCancel = New System.Windows.Forms.Button
        Me.PropertiesLayout = New System.Windows.Forms.TableLayoutPanel
        Me.DecimalLabel = New System.Windows.Forms.Label
        Me.MaximumScroller = New Grasshopper.GUI.GH_DigitScroller
        Me.MinimumScroller = New Grasshopper.GUI.GH_DigitScroller
        Me.MaximumLabel = New System.Windows.Forms.Label
        Me.MinimumLabel = New System.Windows.Forms.Label
        Me.CountLabel = New System.Windows.Forms.Label
        Me.CountScroller = New Grasshopper.GUI.GH_DigitScroller
        Me.GH_HorizontalSeparator1 = New Grasshopper.GUI.GH_HorizontalSeparator
        Me.DecimalSlider = New Grasshopper.GUI.GH_Slider
        Me.ButtonPanel.SuspendLayout()
        Me.PropertiesLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'ButtonPanel
        '
        Me.ButtonPanel.Controls.Add(Me.ButtonOK)
        Me.ButtonPanel.Controls.Add(Me.ButtonCancel)
        Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonPanel.Location = New System.Drawing.Point(0, 132)
        Me.ButtonPanel.Name = "ButtonPanel"
        Me.ButtonPanel.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.ButtonPanel.Size = New System.Drawing.Size(332, 32)
        Me.ButtonPanel.TabIndex = 0
        '
        'ButtonOK
        '
        Me.ButtonOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.ButtonOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.ButtonOK.Location = New System.Drawing.Point(172, 8)
        Me.ButtonOK.Name = "OKButton"
        Me.ButtonOK.Size = New System.Drawing.Size(80, 24)
        Me.ButtonOK.TabIndex = 0
        Me.ButtonOK.Text = "OK"
        Me.ButtonOK.UseVisualStyleBackColor = True
        '
        'ButtonCancel
        '
        Me.ButtonCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.ButtonCancel.Dock = System.Windows.Forms.DockStyle.Right
        Me.ButtonCancel.Location = New System.Drawing.Point(252, 8)
        Me.ButtonCancel.Name = "CancelButton"
        Me.ButtonCancel.Size = New System.Drawing.Size(80, 24)
        Me.ButtonCancel.TabIndex = 1
        Me.ButtonCancel.Text = "Cancel"
        Me.ButtonCancel.UseVisualStyleBackColor = True
        '
        'PropertiesLayout
        '
        Me.PropertiesLayout.ColumnCount = 2
        Me.PropertiesLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 103.0!))
        Me.PropertiesLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PropertiesLayout.Controls.Add(Me.DecimalLabel, 0, 1)
        Me.PropertiesLayout.Controls.Add(Me.MaximumScroller, 1, 4)
        Me.PropertiesLayout.Controls.Add(Me.MinimumScroller, 1, 3)
        Me.PropertiesLayout.Controls.Add(Me.MaximumLabel, 0, 4)
        Me.PropertiesLayout.Controls.Add(Me.MinimumLabel, 0, 3)
        Me.PropertiesLayout.Controls.Add(Me.CountLabel, 0, 0)
        Me.PropertiesLayout.Controls.Add(Me.CountScroller, 1, 0)
        Me.PropertiesLayout.Controls.Add(Me.GH_HorizontalSeparator1, 0, 2)
        Me.PropertiesLayout.Controls.Add(Me.DecimalSlider, 1, 1)
        Me.PropertiesLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PropertiesLayout.Location = New System.Drawing.Point(0, 0)
        Me.PropertiesLayout.Name = "PropertiesLayout"
        Me.PropertiesLayout.RowCount = 6
        Me.PropertiesLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.PropertiesLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.PropertiesLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        Me.PropertiesLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.PropertiesLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.PropertiesLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.PropertiesLayout.Size = New System.Drawing.Size(332, 132)
        Me.PropertiesLayout.TabIndex = 1
        '
        'DecimalLabel
        '
        Me.DecimalLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DecimalLabel.Location = New System.Drawing.Point(1, 23)
        Me.DecimalLabel.Margin = New System.Windows.Forms.Padding(1)
        Me.DecimalLabel.Name = "DecimalLabel"
        Me.DecimalLabel.Size = New System.Drawing.Size(101, 20)
        Me.DecimalLabel.TabIndex = 7
        Me.DecimalLabel.Text = "Decimals"
        Me.DecimalLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'MaximumScroller
        '
        Me.MaximumScroller.AllowRadixDrag = False
        Me.MaximumScroller.AllowTextInput = True
        Me.MaximumScroller.DecimalPlaces = 2
        Me.MaximumScroller.DigitAlign = CType(3, Grasshopper.GUI.Base.GH_DigitAlign)
        Me.MaximumScroller.Digits = 12
        Me.MaximumScroller.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MaximumScroller.Location = New System.Drawing.Point(103, 77)
        Me.MaximumScroller.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.MaximumScroller.MaximumValue = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.MaximumScroller.MinimumValue = New Decimal(New Integer() {1000000, 0, 0, -2147483648})
        Me.MaximumScroller.Name = "MaximumScroller"
        Me.MaximumScroller.Prefix = Nothing
        Me.MaximumScroller.Radix = 10
        Me.MaximumScroller.ShowTextInputOnDoubleClick = True
        Me.MaximumScroller.ShowTextInputOnKeyDown = True
        Me.MaximumScroller.Size = New System.Drawing.Size(229, 21)
        Me.MaximumScroller.Suffix = Nothing
        Me.MaximumScroller.TabIndex = 6
        Me.MaximumScroller.Value = New Decimal(New Integer() {10000, 0, 0, 131072})
        '
        'MinimumScroller
        '
        Me.MinimumScroller.AllowRadixDrag = False
        Me.MinimumScroller.AllowTextInput = True
        Me.MinimumScroller.DecimalPlaces = 2
        Me.MinimumScroller.DigitAlign = CType(3, Grasshopper.GUI.Base.GH_DigitAlign)
        Me.MinimumScroller.Digits = 12
        Me.MinimumScroller.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MinimumScroller.Location = New System.Drawing.Point(103, 55)
        Me.MinimumScroller.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.MinimumScroller.MaximumValue = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.MinimumScroller.MinimumValue = New Decimal(New Integer() {1000000, 0, 0, -2147483648})
        Me.MinimumScroller.Name = "MinimumScroller"
        Me.MinimumScroller.Prefix = Nothing
        Me.MinimumScroller.Radix = 10
        Me.MinimumScroller.ShowTextInputOnDoubleClick = True
        Me.MinimumScroller.ShowTextInputOnKeyDown = True
        Me.MinimumScroller.Size = New System.Drawing.Size(229, 21)
        Me.MinimumScroller.Suffix = Nothing
        Me.MinimumScroller.TabIndex = 5
        Me.MinimumScroller.Value = New Decimal(New Integer() {0, 0, 0, 131072})
        '
        'MaximumLabel
        '
        Me.MaximumLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MaximumLabel.Location = New System.Drawing.Point(1, 77)
        Me.MaximumLabel.Margin = New System.Windows.Forms.Padding(1)
        Me.MaximumLabel.Name = "MaximumLabel"
        Me.MaximumLabel.Size = New System.Drawing.Size(101, 20)
        Me.MaximumLabel.TabIndex = 4
        Me.MaximumLabel.Text = "Maximum"
        Me.MaximumLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'MinimumLabel
        '
        Me.MinimumLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.MinimumLabel.Location = New System.Drawing.Point(1, 55)
        Me.MinimumLabel.Margin = New System.Windows.Forms.Padding(1)
        Me.MinimumLabel.Name = "MinimumLabel"
        Me.MinimumLabel.Size = New System.Drawing.Size(101, 20)
        Me.MinimumLabel.TabIndex = 3
        Me.MinimumLabel.Text = "Minimum"
        Me.MinimumLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CountLabel
        '
        Me.CountLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CountLabel.Location = New System.Drawing.Point(1, 1)
        Me.CountLabel.Margin = New System.Windows.Forms.Padding(1)
        Me.CountLabel.Name = "CountLabel"
        Me.CountLabel.Size = New System.Drawing.Size(101, 20)
        Me.CountLabel.TabIndex = 0
        Me.CountLabel.Text = "Gene Count"
        Me.CountLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'CountScroller
        '
        Me.CountScroller.AllowRadixDrag = True
        Me.CountScroller.AllowTextInput = True
        Me.CountScroller.DecimalPlaces = 0
        Me.CountScroller.Digits = 6
        Me.CountScroller.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CountScroller.Location = New System.Drawing.Point(103, 0)
        Me.CountScroller.Margin = New System.Windows.Forms.Padding(0)
        Me.CountScroller.MaximumValue = New Decimal(New Integer() {1000, 0, 0, 0})
        Me.CountScroller.MinimumValue = New Decimal(New Integer() {1, 0, 0, 0})
        Me.CountScroller.Name = "CountScroller"
        Me.CountScroller.Prefix = Nothing
        Me.CountScroller.Radix = -1
        Me.CountScroller.ShowTextInputOnDoubleClick = True
        Me.CountScroller.ShowTextInputOnKeyDown = True
        Me.CountScroller.Size = New System.Drawing.Size(229, 22)
        Me.CountScroller.Suffix = Nothing
        Me.CountScroller.TabIndex = 1
        Me.CountScroller.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'GH_HorizontalSeparator1
        '
        Me.PropertiesLayout.SetColumnSpan(Me.GH_HorizontalSeparator1, 2)
        Me.GH_HorizontalSeparator1.DisplayMode = CType(2, Grasshopper.GUI.GH_SeparatorDisplay)
        Me.GH_HorizontalSeparator1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GH_HorizontalSeparator1.Location = New System.Drawing.Point(0, 44)
        Me.GH_HorizontalSeparator1.Margin = New System.Windows.Forms.Padding(0)
        Me.GH_HorizontalSeparator1.Name = "GH_HorizontalSeparator1"
        Me.GH_HorizontalSeparator1.Size = New System.Drawing.Size(332, 10)
        Me.GH_HorizontalSeparator1.TabIndex = 2
        '
        'DecimalSlider
        '
        Me.DecimalSlider.ControlEdgeColour = System.Drawing.SystemColors.ControlText
        Me.DecimalSlider.ControlShadowColour = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.DecimalSlider.DecimalPlaces = 0
        Me.DecimalSlider.DrawControlBorder = True
        Me.DecimalSlider.DrawControlShadows = True
        Me.DecimalSlider.FormatMask = "{0}"
        Me.DecimalSlider.GripBottomColour = System.Drawing.SystemColors.Window
        Me.DecimalSlider.GripDisplay = CType(1, Grasshopper.GUI.Base.GH_SliderGripDisplay)
        Me.DecimalSlider.GripEdgeColour = System.Drawing.SystemColors.ControlText
        Me.DecimalSlider.GripTopColour = System.Drawing.SystemColors.Window
        Me.DecimalSlider.Location = New System.Drawing.Point(103, 23)
        Me.DecimalSlider.Margin = New System.Windows.Forms.Padding(0, 1, 0, 0)
        Me.DecimalSlider.Maximum = New Decimal(New Integer() {6, 0, 0, 0})
        Me.DecimalSlider.Minimum = New Decimal(New Integer() {0, 0, 0, 0})
        Me.DecimalSlider.Name = "DecimalSlider"
        Me.DecimalSlider.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
        Me.DecimalSlider.RailDarkColour = System.Drawing.SystemColors.ControlDark
        Me.DecimalSlider.RailDisplay = CType(1, Grasshopper.GUI.Base.GH_SliderRailDisplay)
        Me.DecimalSlider.RailEmptyColour = System.Drawing.SystemColors.Control
        Me.DecimalSlider.RailFullColour = System.Drawing.SystemColors.Highlight
        Me.DecimalSlider.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
        Me.DecimalSlider.ShowTextInputOnDoubleClick = True
        Me.DecimalSlider.ShowTextInputOnKeyDown = True
        Me.DecimalSlider.Size = New System.Drawing.Size(229, 21)
        Me.DecimalSlider.TabIndex = 8
        Me.DecimalSlider.TextColour = System.Drawing.SystemColors.ControlText
        Me.DecimalSlider.TickCount = 7
        Me.DecimalSlider.TickDisplay = CType(1, Grasshopper.GUI.Base.GH_SliderTickDisplay)
        Me.DecimalSlider.TickFrequency = 6
        Me.DecimalSlider.Type = CType(1, Grasshopper.GUI.Base.GH_SliderAccuracy)
        Me.DecimalSlider.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'GalapagosGeneListEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(332, 164)
        Me.Controls.Add(Me.PropertiesLayout)
        Me.Controls.Add(Me.ButtonPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(300, 150)
        Me.Name = "GalapagosGeneListEditor"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "GeneList Editor"
        Me.ButtonPanel.ResumeLayout(False)
        Me.PropertiesLayout.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ButtonPanel As System.Windows.Forms.Panel
    Friend WithEvents ButtonOK As System.Windows.Forms.Button
    Friend WithEvents ButtonCancel As System.Windows.Forms.Button
    Friend WithEvents PropertiesLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents CountLabel As System.Windows.Forms.Label
    Friend WithEvents CountScroller As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents GH_HorizontalSeparator1 As Grasshopper.GUI.GH_HorizontalSeparator
    Friend WithEvents MinimumScroller As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents MaximumLabel As System.Windows.Forms.Label
    Friend WithEvents MinimumLabel As System.Windows.Forms.Label
    Friend WithEvents MaximumScroller As Grasshopper.GUI.GH_DigitScroller
    Friend WithEvents DecimalLabel As System.Windows.Forms.Label
    Friend WithEvents DecimalSlider As Grasshopper.GUI.GH_Slider
End Class
