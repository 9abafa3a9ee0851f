Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_ControlKnobValueEditor
  Inherits System.Windows.Forms.UserControl

#Region "Windows Form Designer generated code"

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
    Me.tblLayout = New System.Windows.Forms.TableLayoutPanel()
    Me.numValue = New Grasshopper.GUI.GH_DigitScroller()
    Me.numUpper = New Grasshopper.GUI.GH_DigitScroller()
    Me.numLower = New Grasshopper.GUI.GH_DigitScroller()
    Me.chkLimit = New System.Windows.Forms.CheckBox()
    Me.tblLayout.SuspendLayout()
    Me.SuspendLayout()
    '
    'tblLayout
    '
    Me.tblLayout.ColumnCount = 1
    Me.tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblLayout.Controls.Add(Me.numValue, 0, 4)
    Me.tblLayout.Controls.Add(Me.numUpper, 0, 2)
    Me.tblLayout.Controls.Add(Me.numLower, 0, 1)
    Me.tblLayout.Controls.Add(Me.chkLimit, 0, 0)
    Me.tblLayout.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tblLayout.Location = New System.Drawing.Point(0, 0)
    Me.tblLayout.Name = "tblLayout"
    Me.tblLayout.RowCount = 5
    Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.tblLayout.Size = New System.Drawing.Size(228, 87)
    Me.tblLayout.TabIndex = 1
    '
    'numValue
    '
    Me.numValue.AllowRadixDrag = False
    Me.numValue.AllowTextInput = False
    Me.numValue.DecimalPlaces = 2
    Me.numValue.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.numValue.Digits = 10
    Me.numValue.Dock = System.Windows.Forms.DockStyle.Fill
    Me.numValue.Location = New System.Drawing.Point(0, 67)
    Me.numValue.Margin = New System.Windows.Forms.Padding(0)
    Me.numValue.MaximumValue = New Decimal(New Integer() {1000000, 0, 0, 0})
    Me.numValue.MinimumValue = New Decimal(New Integer() {1000000, 0, 0, -2147483648})
    Me.numValue.Name = "numValue"
    Me.numValue.Prefix = "Val"
    Me.numValue.Radix = 8
    Me.numValue.ShowTextInputOnDoubleClick = True
    Me.numValue.ShowTextInputOnKeyDown = True
    Me.numValue.Size = New System.Drawing.Size(228, 20)
    Me.numValue.Suffix = Nothing
    Me.numValue.TabIndex = 8
    Me.numValue.Value = New Decimal(New Integer() {0, 0, 0, 131072})
    '
    'numUpper
    '
    Me.numUpper.AllowRadixDrag = False
    Me.numUpper.AllowTextInput = False
    Me.numUpper.DecimalPlaces = 2
    Me.numUpper.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.numUpper.Digits = 10
    Me.numUpper.Dock = System.Windows.Forms.DockStyle.Fill
    Me.numUpper.Location = New System.Drawing.Point(0, 42)
    Me.numUpper.Margin = New System.Windows.Forms.Padding(0)
    Me.numUpper.MaximumValue = New Decimal(New Integer() {1000000, 0, 0, 0})
    Me.numUpper.MinimumValue = New Decimal(New Integer() {999999, 0, 0, -2147483648})
    Me.numUpper.Name = "numUpper"
    Me.numUpper.Prefix = "Max"
    Me.numUpper.Radix = 8
    Me.numUpper.ShowTextInputOnDoubleClick = True
    Me.numUpper.ShowTextInputOnKeyDown = True
    Me.numUpper.Size = New System.Drawing.Size(228, 20)
    Me.numUpper.Suffix = Nothing
    Me.numUpper.TabIndex = 7
    Me.numUpper.Value = New Decimal(New Integer() {0, 0, 0, 131072})
    '
    'numLower
    '
    Me.numLower.AllowRadixDrag = False
    Me.numLower.AllowTextInput = False
    Me.numLower.DecimalPlaces = 2
    Me.numLower.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
    Me.numLower.Digits = 10
    Me.numLower.Dock = System.Windows.Forms.DockStyle.Fill
    Me.numLower.Location = New System.Drawing.Point(0, 20)
    Me.numLower.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
    Me.numLower.MaximumValue = New Decimal(New Integer() {999999, 0, 0, 0})
    Me.numLower.MinimumValue = New Decimal(New Integer() {1000000, 0, 0, -2147483648})
    Me.numLower.Name = "numLower"
    Me.numLower.Prefix = "Min"
    Me.numLower.Radix = 8
    Me.numLower.ShowTextInputOnDoubleClick = True
    Me.numLower.ShowTextInputOnKeyDown = True
    Me.numLower.Size = New System.Drawing.Size(228, 20)
    Me.numLower.Suffix = Nothing
    Me.numLower.TabIndex = 6
    Me.numLower.Value = New Decimal(New Integer() {0, 0, 0, 131072})
    '
    'chkLimit
    '
    Me.chkLimit.AutoSize = True
    Me.chkLimit.Checked = True
    Me.chkLimit.CheckState = System.Windows.Forms.CheckState.Checked
    Me.chkLimit.Dock = System.Windows.Forms.DockStyle.Fill
    Me.chkLimit.Location = New System.Drawing.Point(2, 0)
    Me.chkLimit.Margin = New System.Windows.Forms.Padding(2, 0, 0, 0)
    Me.chkLimit.Name = "chkLimit"
    Me.chkLimit.Size = New System.Drawing.Size(226, 20)
    Me.chkLimit.TabIndex = 9
    Me.chkLimit.Text = "Limit value to range"
    Me.chkLimit.UseVisualStyleBackColor = True
    '
    'GH_ControlKnobValueEditor
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.tblLayout)
    Me.Name = "GH_ControlKnobValueEditor"
    Me.Size = New System.Drawing.Size(228, 87)
    Me.tblLayout.ResumeLayout(False)
    Me.tblLayout.PerformLayout()
    Me.ResumeLayout(False)

  End Sub

#End Region
  Public WithEvents tblLayout As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents numValue As Grasshopper.GUI.GH_DigitScroller
  Friend WithEvents numUpper As Grasshopper.GUI.GH_DigitScroller
  Friend WithEvents numLower As Grasshopper.GUI.GH_DigitScroller
  Friend WithEvents chkLimit As System.Windows.Forms.CheckBox
End Class
End Namespace
