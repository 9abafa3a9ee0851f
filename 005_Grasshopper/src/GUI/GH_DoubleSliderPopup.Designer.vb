Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_DoubleSliderPopup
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
    Me.btnOK = New System.Windows.Forms.Button()
    Me.numUpper = New System.Windows.Forms.NumericUpDown()
    Me.numLower = New System.Windows.Forms.NumericUpDown()
    Me.Panel2 = New System.Windows.Forms.Panel()
    Me.btnCancel = New System.Windows.Forms.Button()
    Me.lblAccuracy = New System.Windows.Forms.Label()
    Me.numValue = New System.Windows.Forms.NumericUpDown()
    Me.lblDigits = New System.Windows.Forms.Label()
    Me.grpType = New System.Windows.Forms.GroupBox()
    Me.tblType = New System.Windows.Forms.TableLayoutPanel()
    Me.sldDigits = New GH_Slider()
    Me.cmbAccuracy = New System.Windows.Forms.ComboBox()
    Me.grpDomain = New System.Windows.Forms.GroupBox()
    Me.tblDomain = New System.Windows.Forms.TableLayoutPanel()
    Me.numLength = New System.Windows.Forms.NumericUpDown()
    Me.Label1 = New System.Windows.Forms.Label()
    Me.lblUpper = New System.Windows.Forms.Label()
    Me.lblLower = New System.Windows.Forms.Label()
    Me.grpValue = New System.Windows.Forms.GroupBox()
    Me.tblValue = New System.Windows.Forms.TableLayoutPanel()
    Me.sldValue = New GH_Slider()
    Me.lblValue = New System.Windows.Forms.Label()
    Me.pnSep1 = New System.Windows.Forms.Panel()
    Me.Panel1 = New System.Windows.Forms.Panel()
    CType(Me.numUpper, System.ComponentModel.ISupportInitialize).BeginInit()
    CType(Me.numLower, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.Panel2.SuspendLayout()
    CType(Me.numValue, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.grpType.SuspendLayout()
    Me.tblType.SuspendLayout()
    Me.grpDomain.SuspendLayout()
    Me.tblDomain.SuspendLayout()
    CType(Me.numLength, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.grpValue.SuspendLayout()
    Me.tblValue.SuspendLayout()
    Me.SuspendLayout()
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(120, 8)
    Me.btnOK.Name = "btnOK"
    Me.btnOK.Size = New System.Drawing.Size(80, 24)
    Me.btnOK.TabIndex = 5
    Me.btnOK.Text = "OK"
    Me.btnOK.UseVisualStyleBackColor = True
    '
    'numUpper
    '
    Me.numUpper.DecimalPlaces = 4
    Me.numUpper.Dock = System.Windows.Forms.DockStyle.Fill
    Me.numUpper.Location = New System.Drawing.Point(94, 23)
    Me.numUpper.Margin = New System.Windows.Forms.Padding(0)
    Me.numUpper.Maximum = New Decimal(New Integer() {1410065408, 2, 0, 0})
    Me.numUpper.Minimum = New Decimal(New Integer() {1410065408, 2, 0, -2147483648})
    Me.numUpper.Name = "numUpper"
    Me.numUpper.Size = New System.Drawing.Size(176, 20)
    Me.numUpper.TabIndex = 5
    Me.numUpper.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    Me.numUpper.ThousandsSeparator = True
    Me.numUpper.Value = New Decimal(New Integer() {1, 0, 0, 0})
    '
    'numLower
    '
    Me.numLower.DecimalPlaces = 4
    Me.numLower.Dock = System.Windows.Forms.DockStyle.Fill
    Me.numLower.Location = New System.Drawing.Point(94, 0)
    Me.numLower.Margin = New System.Windows.Forms.Padding(0)
    Me.numLower.Maximum = New Decimal(New Integer() {1410065408, 2, 0, 0})
    Me.numLower.Minimum = New Decimal(New Integer() {1410065408, 2, 0, -2147483648})
    Me.numLower.Name = "numLower"
    Me.numLower.Size = New System.Drawing.Size(176, 20)
    Me.numLower.TabIndex = 3
    Me.numLower.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    Me.numLower.ThousandsSeparator = True
    '
    'Panel2
    '
    Me.Panel2.Controls.Add(Me.btnOK)
    Me.Panel2.Controls.Add(Me.btnCancel)
    Me.Panel2.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.Panel2.Location = New System.Drawing.Point(5, 273)
    Me.Panel2.Name = "Panel2"
    Me.Panel2.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Me.Panel2.Size = New System.Drawing.Size(280, 32)
    Me.Panel2.TabIndex = 9
    '
    'btnCancel
    '
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnCancel.Location = New System.Drawing.Point(200, 8)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(80, 24)
    Me.btnCancel.TabIndex = 6
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'lblAccuracy
    '
    Me.lblAccuracy.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblAccuracy.Location = New System.Drawing.Point(1, 1)
    Me.lblAccuracy.Margin = New System.Windows.Forms.Padding(1)
    Me.lblAccuracy.Name = "lblAccuracy"
    Me.lblAccuracy.Size = New System.Drawing.Size(92, 23)
    Me.lblAccuracy.TabIndex = 4
    Me.lblAccuracy.Text = "Rounding"
    Me.lblAccuracy.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'numValue
    '
    Me.numValue.DecimalPlaces = 4
    Me.numValue.Dock = System.Windows.Forms.DockStyle.Fill
    Me.numValue.Location = New System.Drawing.Point(94, 0)
    Me.numValue.Margin = New System.Windows.Forms.Padding(0)
    Me.numValue.Maximum = New Decimal(New Integer() {1410065408, 2, 0, 0})
    Me.numValue.Minimum = New Decimal(New Integer() {1410065408, 2, 0, -2147483648})
    Me.numValue.Name = "numValue"
    Me.numValue.Size = New System.Drawing.Size(176, 20)
    Me.numValue.TabIndex = 11
    Me.numValue.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    '
    'lblDigits
    '
    Me.lblDigits.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblDigits.Location = New System.Drawing.Point(1, 26)
    Me.lblDigits.Margin = New System.Windows.Forms.Padding(1)
    Me.lblDigits.Name = "lblDigits"
    Me.lblDigits.Size = New System.Drawing.Size(92, 23)
    Me.lblDigits.TabIndex = 12
    Me.lblDigits.Text = "Digits"
    Me.lblDigits.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'grpType
    '
    Me.grpType.Controls.Add(Me.tblType)
    Me.grpType.Dock = System.Windows.Forms.DockStyle.Top
    Me.grpType.Location = New System.Drawing.Point(5, 5)
    Me.grpType.Name = "grpType"
    Me.grpType.Padding = New System.Windows.Forms.Padding(5)
    Me.grpType.Size = New System.Drawing.Size(280, 73)
    Me.grpType.TabIndex = 11
    Me.grpType.TabStop = False
    Me.grpType.Text = "Slider accuracy"
    '
    'tblType
    '
    Me.tblType.ColumnCount = 2
    Me.tblType.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
    Me.tblType.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 65.0!))
    Me.tblType.Controls.Add(Me.sldDigits, 1, 1)
    Me.tblType.Controls.Add(Me.lblDigits, 0, 1)
    Me.tblType.Controls.Add(Me.lblAccuracy, 0, 0)
    Me.tblType.Controls.Add(Me.cmbAccuracy, 1, 0)
    Me.tblType.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tblType.Location = New System.Drawing.Point(5, 18)
    Me.tblType.Name = "tblType"
    Me.tblType.RowCount = 2
    Me.tblType.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tblType.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tblType.Size = New System.Drawing.Size(270, 50)
    Me.tblType.TabIndex = 0
    '
    'sldDigits
    '
    Me.sldDigits.DisplayFormat = "{0}"
    Me.sldDigits.Dock = System.Windows.Forms.DockStyle.Fill
    Me.sldDigits.DrawRail = True
    Me.sldDigits.GripBackColor = System.Drawing.SystemColors.Window
    Me.sldDigits.GripForeColor = System.Drawing.SystemColors.WindowText
    Me.sldDigits.Location = New System.Drawing.Point(95, 26)
    Me.sldDigits.Margin = New System.Windows.Forms.Padding(1)
    Me.sldDigits.Max = 12.0R
    Me.sldDigits.Min = 0.0R
    Me.sldDigits.Name = "sldDigits"
    Me.sldDigits.NumericFormat = "#0"
    Me.sldDigits.Size = New System.Drawing.Size(174, 23)
    Me.sldDigits.TabIndex = 13
    Me.sldDigits.TextInputMode = GH_SliderInputMode.All
    Me.sldDigits.TickFrequency = 12
    Me.sldDigits.Value = 4.0R
    Me.sldDigits.ValueF = 4.0!
    '
    'cmbAccuracy
    '
    Me.cmbAccuracy.Dock = System.Windows.Forms.DockStyle.Fill
    Me.cmbAccuracy.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
    Me.cmbAccuracy.FormattingEnabled = True
    Me.cmbAccuracy.Items.AddRange(New Object() {"Floating point", "Integers", "Odd numbers", "Even numbers"})
    Me.cmbAccuracy.Location = New System.Drawing.Point(94, 0)
    Me.cmbAccuracy.Margin = New System.Windows.Forms.Padding(0)
    Me.cmbAccuracy.Name = "cmbAccuracy"
    Me.cmbAccuracy.Size = New System.Drawing.Size(176, 21)
    Me.cmbAccuracy.TabIndex = 14
    '
    'grpDomain
    '
    Me.grpDomain.Controls.Add(Me.tblDomain)
    Me.grpDomain.Dock = System.Windows.Forms.DockStyle.Top
    Me.grpDomain.Location = New System.Drawing.Point(5, 88)
    Me.grpDomain.Name = "grpDomain"
    Me.grpDomain.Padding = New System.Windows.Forms.Padding(5)
    Me.grpDomain.Size = New System.Drawing.Size(280, 94)
    Me.grpDomain.TabIndex = 12
    Me.grpDomain.TabStop = False
    Me.grpDomain.Text = "Numeric domain"
    '
    'tblDomain
    '
    Me.tblDomain.ColumnCount = 2
    Me.tblDomain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
    Me.tblDomain.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 65.0!))
    Me.tblDomain.Controls.Add(Me.numLength, 1, 2)
    Me.tblDomain.Controls.Add(Me.numUpper, 1, 1)
    Me.tblDomain.Controls.Add(Me.Label1, 0, 2)
    Me.tblDomain.Controls.Add(Me.numLower, 1, 0)
    Me.tblDomain.Controls.Add(Me.lblUpper, 0, 1)
    Me.tblDomain.Controls.Add(Me.lblLower, 0, 0)
    Me.tblDomain.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tblDomain.Location = New System.Drawing.Point(5, 18)
    Me.tblDomain.Name = "tblDomain"
    Me.tblDomain.RowCount = 3
    Me.tblDomain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
    Me.tblDomain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
    Me.tblDomain.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
    Me.tblDomain.Size = New System.Drawing.Size(270, 71)
    Me.tblDomain.TabIndex = 0
    '
    'numLength
    '
    Me.numLength.DecimalPlaces = 4
    Me.numLength.Dock = System.Windows.Forms.DockStyle.Fill
    Me.numLength.Location = New System.Drawing.Point(94, 46)
    Me.numLength.Margin = New System.Windows.Forms.Padding(0)
    Me.numLength.Maximum = New Decimal(New Integer() {1410065408, 2, 0, 0})
    Me.numLength.Minimum = New Decimal(New Integer() {1410065408, 2, 0, -2147483648})
    Me.numLength.Name = "numLength"
    Me.numLength.Size = New System.Drawing.Size(176, 20)
    Me.numLength.TabIndex = 14
    Me.numLength.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    Me.numLength.ThousandsSeparator = True
    Me.numLength.Value = New Decimal(New Integer() {1, 0, 0, 0})
    '
    'Label1
    '
    Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Label1.Location = New System.Drawing.Point(1, 47)
    Me.Label1.Margin = New System.Windows.Forms.Padding(1)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(92, 23)
    Me.Label1.TabIndex = 13
    Me.Label1.Text = "Length"
    Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'lblUpper
    '
    Me.lblUpper.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblUpper.Location = New System.Drawing.Point(1, 24)
    Me.lblUpper.Margin = New System.Windows.Forms.Padding(1)
    Me.lblUpper.Name = "lblUpper"
    Me.lblUpper.Size = New System.Drawing.Size(92, 21)
    Me.lblUpper.TabIndex = 12
    Me.lblUpper.Text = "Upper limit"
    Me.lblUpper.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'lblLower
    '
    Me.lblLower.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblLower.Location = New System.Drawing.Point(1, 1)
    Me.lblLower.Margin = New System.Windows.Forms.Padding(1)
    Me.lblLower.Name = "lblLower"
    Me.lblLower.Size = New System.Drawing.Size(92, 21)
    Me.lblLower.TabIndex = 4
    Me.lblLower.Text = "Lower limit"
    Me.lblLower.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'grpValue
    '
    Me.grpValue.Controls.Add(Me.tblValue)
    Me.grpValue.Dock = System.Windows.Forms.DockStyle.Top
    Me.grpValue.Location = New System.Drawing.Point(5, 192)
    Me.grpValue.Name = "grpValue"
    Me.grpValue.Padding = New System.Windows.Forms.Padding(5)
    Me.grpValue.Size = New System.Drawing.Size(280, 73)
    Me.grpValue.TabIndex = 13
    Me.grpValue.TabStop = False
    Me.grpValue.Text = "Numeric value"
    '
    'tblValue
    '
    Me.tblValue.ColumnCount = 2
    Me.tblValue.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 35.0!))
    Me.tblValue.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 65.0!))
    Me.tblValue.Controls.Add(Me.numValue, 1, 0)
    Me.tblValue.Controls.Add(Me.sldValue, 0, 1)
    Me.tblValue.Controls.Add(Me.lblValue, 0, 0)
    Me.tblValue.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tblValue.Location = New System.Drawing.Point(5, 18)
    Me.tblValue.Name = "tblValue"
    Me.tblValue.RowCount = 2
    Me.tblValue.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tblValue.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.tblValue.Size = New System.Drawing.Size(270, 50)
    Me.tblValue.TabIndex = 0
    '
    'sldValue
    '
    Me.tblValue.SetColumnSpan(Me.sldValue, 2)
    Me.sldValue.DisplayFormat = "{0}"
    Me.sldValue.DrawRail = True
    Me.sldValue.GripBackColor = System.Drawing.SystemColors.Window
    Me.sldValue.GripForeColor = System.Drawing.SystemColors.WindowText
    Me.sldValue.Location = New System.Drawing.Point(0, 25)
    Me.sldValue.Margin = New System.Windows.Forms.Padding(0)
    Me.sldValue.Max = 1.0R
    Me.sldValue.Min = 0.0R
    Me.sldValue.Name = "sldValue"
    Me.sldValue.NumericFormat = "##0.00"
    Me.sldValue.Size = New System.Drawing.Size(270, 20)
    Me.sldValue.TabIndex = 7
    Me.sldValue.TextInputMode = GH_SliderInputMode.All
    Me.sldValue.TickFrequency = 10
    Me.sldValue.Value = 0.5R
    Me.sldValue.ValueF = 0.5!
    '
    'lblValue
    '
    Me.lblValue.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblValue.Location = New System.Drawing.Point(1, 1)
    Me.lblValue.Margin = New System.Windows.Forms.Padding(1)
    Me.lblValue.Name = "lblValue"
    Me.lblValue.Size = New System.Drawing.Size(92, 23)
    Me.lblValue.TabIndex = 4
    Me.lblValue.Text = "Value"
    Me.lblValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'pnSep1
    '
    Me.pnSep1.Dock = System.Windows.Forms.DockStyle.Top
    Me.pnSep1.Location = New System.Drawing.Point(5, 78)
    Me.pnSep1.Name = "pnSep1"
    Me.pnSep1.Size = New System.Drawing.Size(280, 10)
    Me.pnSep1.TabIndex = 14
    '
    'Panel1
    '
    Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
    Me.Panel1.Location = New System.Drawing.Point(5, 182)
    Me.Panel1.Name = "Panel1"
    Me.Panel1.Size = New System.Drawing.Size(280, 10)
    Me.Panel1.TabIndex = 15
    '
    'GH_DoubleSliderPopup
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(290, 310)
    Me.Controls.Add(Me.grpValue)
    Me.Controls.Add(Me.Panel1)
    Me.Controls.Add(Me.grpDomain)
    Me.Controls.Add(Me.Panel2)
    Me.Controls.Add(Me.pnSep1)
    Me.Controls.Add(Me.grpType)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
    Me.HelpButton = True
    Me.KeyPreview = True
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(260, 130)
    Me.Name = "GH_DoubleSliderPopup"
    Me.Padding = New System.Windows.Forms.Padding(5)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Constant: {value}"
    CType(Me.numUpper, System.ComponentModel.ISupportInitialize).EndInit()
    CType(Me.numLower, System.ComponentModel.ISupportInitialize).EndInit()
    Me.Panel2.ResumeLayout(False)
    CType(Me.numValue, System.ComponentModel.ISupportInitialize).EndInit()
    Me.grpType.ResumeLayout(False)
    Me.tblType.ResumeLayout(False)
    Me.grpDomain.ResumeLayout(False)
    Me.tblDomain.ResumeLayout(False)
    CType(Me.numLength, System.ComponentModel.ISupportInitialize).EndInit()
    Me.grpValue.ResumeLayout(False)
    Me.tblValue.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents numUpper As System.Windows.Forms.NumericUpDown
  Friend WithEvents numLower As System.Windows.Forms.NumericUpDown
  Friend WithEvents Panel2 As System.Windows.Forms.Panel
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents lblAccuracy As System.Windows.Forms.Label
  Friend WithEvents sldValue As GH_Slider
  Friend WithEvents numValue As System.Windows.Forms.NumericUpDown
  Friend WithEvents lblDigits As System.Windows.Forms.Label
  Friend WithEvents sldDigits As GH_Slider
  Friend WithEvents grpType As System.Windows.Forms.GroupBox
  Friend WithEvents tblType As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents cmbAccuracy As System.Windows.Forms.ComboBox
  Friend WithEvents grpDomain As System.Windows.Forms.GroupBox
  Friend WithEvents tblDomain As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents lblUpper As System.Windows.Forms.Label
  Friend WithEvents lblLower As System.Windows.Forms.Label
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents numLength As System.Windows.Forms.NumericUpDown
  Friend WithEvents grpValue As System.Windows.Forms.GroupBox
  Friend WithEvents tblValue As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents lblValue As System.Windows.Forms.Label
  Friend WithEvents pnSep1 As System.Windows.Forms.Panel
  Friend WithEvents Panel1 As System.Windows.Forms.Panel

End Class
End Namespace
