Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EH_NumericScrollerValueEditor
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
        Me.tblLayout = New System.Windows.Forms.TableLayoutPanel
        Me.numValue = New Grasshopper.GUI.EH_NumericTextBox
        Me.numUpper = New Grasshopper.GUI.EH_NumericTextBox
        Me.numLower = New Grasshopper.GUI.EH_NumericTextBox
        Dim lblLower As System.Windows.Forms.Label
        Dim lblUpper As System.Windows.Forms.Label
        Dim lblValue As System.Windows.Forms.Label = New System.Windows.Forms.Label
        lblUpper = New System.Windows.Forms.Label
        lblLower = New System.Windows.Forms.Label
        Me.tblLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblValue
        '
        lblValue.AutoSize = True
        lblValue.Dock = System.Windows.Forms.DockStyle.Fill
        lblValue.Location = New System.Drawing.Point(7, 41)
        lblValue.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        lblValue.Name = "lblValue"
        lblValue.Size = New System.Drawing.Size(70, 16)
        lblValue.TabIndex = 4
        lblValue.Text = "Value"
        lblValue.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUpper
        '
        lblUpper.AutoSize = True
        lblUpper.Dock = System.Windows.Forms.DockStyle.Fill
        lblUpper.Location = New System.Drawing.Point(7, 20)
        lblUpper.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        lblUpper.Name = "lblUpper"
        lblUpper.Size = New System.Drawing.Size(70, 16)
        lblUpper.TabIndex = 2
        lblUpper.Text = "Upper limit"
        lblUpper.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLower
        '
        lblLower.AutoSize = True
        lblLower.Dock = System.Windows.Forms.DockStyle.Fill
        lblLower.Location = New System.Drawing.Point(7, 2)
        lblLower.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        lblLower.Name = "lblLower"
        lblLower.Size = New System.Drawing.Size(70, 16)
        lblLower.TabIndex = 0
        lblLower.Text = "Lower limit"
        lblLower.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tblLayout
        '
        Me.tblLayout.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tblLayout.ColumnCount = 2
        Me.tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 75.0!))
        Me.tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblLayout.Controls.Add(Me.numValue, 1, 3)
        Me.tblLayout.Controls.Add(lblValue, 0, 3)
        Me.tblLayout.Controls.Add(Me.numUpper, 1, 1)
        Me.tblLayout.Controls.Add(lblUpper, 0, 1)
        Me.tblLayout.Controls.Add(lblLower, 0, 0)
        Me.tblLayout.Controls.Add(Me.numLower, 1, 0)
        Me.tblLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblLayout.Location = New System.Drawing.Point(0, 0)
        Me.tblLayout.Name = "tblLayout"
        Me.tblLayout.RowCount = 4
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.tblLayout.Size = New System.Drawing.Size(200, 59)
        Me.tblLayout.TabIndex = 0
        '
        'numValue
        '
        Me.numValue.BackColor = System.Drawing.SystemColors.Window
        Me.numValue.Decimals = 2
        Me.numValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numValue.Location = New System.Drawing.Point(79, 41)
        Me.numValue.LowerLimit = -10000000.0R
        Me.numValue.Margin = New System.Windows.Forms.Padding(0)
        Me.numValue.Name = "numValue"
        Me.numValue.Prefix = ""
        Me.numValue.ScrollDamping = 5
        Me.numValue.ScrollIncrement = 1.0R
        Me.numValue.ScrollMethod = Grasshopper.GUI.EH_NumericTextBox.EH_Scroll_Method.linear
        Me.numValue.ScrollMouseRelation = Grasshopper.GUI.EH_NumericTextBox.EH_ScrollMouseRelation.None
        Me.numValue.ScrollWidth = 16
        Me.numValue.Size = New System.Drawing.Size(119, 16)
        Me.numValue.Suffix = ""
        Me.numValue.TabIndex = 5
        Me.numValue.UpperLimit = 10000000.0R
        Me.numValue.Value = 0
        '
        'numUpper
        '
        Me.numUpper.BackColor = System.Drawing.SystemColors.Window
        Me.numUpper.Decimals = 2
        Me.numUpper.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numUpper.Location = New System.Drawing.Point(79, 20)
        Me.numUpper.LowerLimit = -10000000.0R
        Me.numUpper.Margin = New System.Windows.Forms.Padding(0)
        Me.numUpper.Name = "numUpper"
        Me.numUpper.Prefix = ""
        Me.numUpper.ScrollDamping = 5
        Me.numUpper.ScrollIncrement = 1.0R
        Me.numUpper.ScrollMethod = Grasshopper.GUI.EH_NumericTextBox.EH_Scroll_Method.linear
        Me.numUpper.ScrollMouseRelation = Grasshopper.GUI.EH_NumericTextBox.EH_ScrollMouseRelation.None
        Me.numUpper.ScrollWidth = 16
        Me.numUpper.Size = New System.Drawing.Size(119, 16)
        Me.numUpper.Suffix = ""
        Me.numUpper.TabIndex = 3
        Me.numUpper.UpperLimit = 10000000.0R
        Me.numUpper.Value = 0
        '
        'numLower
        '
        Me.numLower.BackColor = System.Drawing.SystemColors.Window
        Me.numLower.Decimals = 2
        Me.numLower.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numLower.Location = New System.Drawing.Point(79, 2)
        Me.numLower.LowerLimit = -10000000.0R
        Me.numLower.Margin = New System.Windows.Forms.Padding(0)
        Me.numLower.Name = "numLower"
        Me.numLower.Prefix = ""
        Me.numLower.ScrollDamping = 5
        Me.numLower.ScrollIncrement = 1.0R
        Me.numLower.ScrollMethod = Grasshopper.GUI.EH_NumericTextBox.EH_Scroll_Method.linear
        Me.numLower.ScrollMouseRelation = Grasshopper.GUI.EH_NumericTextBox.EH_ScrollMouseRelation.None
        Me.numLower.ScrollWidth = 16
        Me.numLower.Size = New System.Drawing.Size(119, 16)
        Me.numLower.Suffix = ""
        Me.numLower.TabIndex = 1
        Me.numLower.UpperLimit = 10000000.0R
        Me.numLower.Value = 0
        '
        'EH_NumericScrollerValueEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.tblLayout)
        Me.Name = "EH_NumericScrollerValueEditor"
        Me.Size = New System.Drawing.Size(200, 59)
        Me.tblLayout.ResumeLayout(False)
        Me.tblLayout.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents numLower As Grasshopper.GUI.EH_NumericTextBox
    Friend WithEvents numUpper As Grasshopper.GUI.EH_NumericTextBox
    Public WithEvents numValue As Grasshopper.GUI.EH_NumericTextBox
    Public WithEvents tblLayout As System.Windows.Forms.TableLayoutPanel

End Class
End Namespace
