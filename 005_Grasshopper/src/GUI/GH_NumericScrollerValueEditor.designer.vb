Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GH_NumericScrollerValueEditor
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tblLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.numValue = New Grasshopper.GUI.GH_DigitScroller()
        Me.numUpper = New Grasshopper.GUI.GH_DigitScroller()
        Me.numLower = New Grasshopper.GUI.GH_DigitScroller()
        Me.tblLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'tblLayout
        '
        Me.tblLayout.ColumnCount = 1
        Me.tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblLayout.Controls.Add(Me.numValue, 0, 3)
        Me.tblLayout.Controls.Add(Me.numUpper, 0, 1)
        Me.tblLayout.Controls.Add(Me.numLower, 0, 0)
        Me.tblLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblLayout.Location = New System.Drawing.Point(0, 0)
        Me.tblLayout.Name = "tblLayout"
        Me.tblLayout.RowCount = 4
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblLayout.Size = New System.Drawing.Size(197, 65)
        Me.tblLayout.TabIndex = 0
        '
        'numValue
        '
        Me.numValue.AllowRadixDrag = False
        Me.numValue.DecimalPlaces = 2
        Me.numValue.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
        Me.numValue.Digits = 10
        Me.numValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numValue.AllowTextInput = False
        Me.numValue.Location = New System.Drawing.Point(0, 45)
        Me.numValue.Margin = New System.Windows.Forms.Padding(0)
        Me.numValue.MaximumValue = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.numValue.MinimumValue = New Decimal(New Integer() {1000000, 0, 0, -2147483648})
        Me.numValue.Name = "numValue"
        Me.numValue.Prefix = "Val"
        Me.numValue.Radix = 8
        Me.numValue.Size = New System.Drawing.Size(197, 20)
        Me.numValue.Suffix = Nothing
        Me.numValue.TabIndex = 8
        Me.numValue.Value = New Decimal(New Integer() {0, 0, 0, 131072})
        '
        'numUpper
        '
        Me.numUpper.AllowRadixDrag = False
        Me.numUpper.DecimalPlaces = 2
        Me.numUpper.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
        Me.numUpper.Digits = 10
        Me.numUpper.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numUpper.AllowTextInput = False
        Me.numUpper.Location = New System.Drawing.Point(0, 22)
        Me.numUpper.Margin = New System.Windows.Forms.Padding(0)
        Me.numUpper.MaximumValue = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.numUpper.MinimumValue = New Decimal(New Integer() {999999, 0, 0, -2147483648})
        Me.numUpper.Name = "numUpper"
        Me.numUpper.Prefix = "Max"
        Me.numUpper.Radix = 8
        Me.numUpper.Size = New System.Drawing.Size(197, 20)
        Me.numUpper.Suffix = Nothing
        Me.numUpper.TabIndex = 7
        Me.numUpper.Value = New Decimal(New Integer() {0, 0, 0, 131072})
        '
        'numLower
        '
        Me.numLower.AllowRadixDrag = False
        Me.numLower.DecimalPlaces = 2
        Me.numLower.DigitAlign = Grasshopper.GUI.Base.GH_DigitAlign.Right
        Me.numLower.Digits = 10
        Me.numLower.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numLower.AllowTextInput = False
        Me.numLower.Location = New System.Drawing.Point(0, 0)
        Me.numLower.Margin = New System.Windows.Forms.Padding(0, 0, 0, 2)
        Me.numLower.MaximumValue = New Decimal(New Integer() {999999, 0, 0, 0})
        Me.numLower.MinimumValue = New Decimal(New Integer() {1000000, 0, 0, -2147483648})
        Me.numLower.Name = "numLower"
        Me.numLower.Prefix = "Min"
        Me.numLower.Radix = 8
        Me.numLower.Size = New System.Drawing.Size(197, 20)
        Me.numLower.Suffix = Nothing
        Me.numLower.TabIndex = 6
        Me.numLower.Value = New Decimal(New Integer() {0, 0, 0, 131072})
        '
        'GH_NumericScrollerValueEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tblLayout)
        Me.Name = "GH_NumericScrollerValueEditor"
        Me.Size = New System.Drawing.Size(197, 65)
        Me.tblLayout.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Public WithEvents tblLayout As TableLayoutPanel
    Friend WithEvents numLower As GH_DigitScroller
    Friend WithEvents numValue As GH_DigitScroller
    Friend WithEvents numUpper As GH_DigitScroller
End Class
End Namespace
