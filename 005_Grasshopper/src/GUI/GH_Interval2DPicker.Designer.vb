Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_Interval2DPicker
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
        Dim Label3 As System.Windows.Forms.Label
        Dim Label2 As System.Windows.Forms.Label
        Dim Label1 As System.Windows.Forms.Label
        Dim lblVDomain As System.Windows.Forms.Label
        Dim lblUDomain As System.Windows.Forms.Label
        Dim lblUMin As System.Windows.Forms.Label
        Me.tblControls = New System.Windows.Forms.TableLayoutPanel()
        Me.numVMax = New System.Windows.Forms.NumericUpDown()
        Me.numVMin = New System.Windows.Forms.NumericUpDown()
        Me.numUMax = New System.Windows.Forms.NumericUpDown()
        Me.numUMin = New System.Windows.Forms.NumericUpDown()
        Label3 = New System.Windows.Forms.Label()
        Label2 = New System.Windows.Forms.Label()
        Label1 = New System.Windows.Forms.Label()
        lblVDomain = New System.Windows.Forms.Label()
        lblUDomain = New System.Windows.Forms.Label()
        lblUMin = New System.Windows.Forms.Label()
        Me.tblControls.SuspendLayout()
        CType(Me.numVMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numVMin, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numUMax, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numUMin, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label3
        '
        Label3.Dock = System.Windows.Forms.DockStyle.Fill
        Label3.Location = New System.Drawing.Point(1, 130)
        Label3.Margin = New System.Windows.Forms.Padding(0)
        Label3.Name = "Label3"
        Label3.Size = New System.Drawing.Size(30, 19)
        Label3.TabIndex = 9
        Label3.Text = "max"
        '
        'Label2
        '
        Label2.Dock = System.Windows.Forms.DockStyle.Fill
        Label2.Location = New System.Drawing.Point(1, 111)
        Label2.Margin = New System.Windows.Forms.Padding(0)
        Label2.Name = "Label2"
        Label2.Size = New System.Drawing.Size(30, 18)
        Label2.TabIndex = 7
        Label2.Text = "min"
        '
        'Label1
        '
        Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Label1.Location = New System.Drawing.Point(1, 55)
        Label1.Margin = New System.Windows.Forms.Padding(0)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(30, 18)
        Label1.TabIndex = 5
        Label1.Text = "max"
        '
        'lblVDomain
        '
        lblVDomain.BackColor = System.Drawing.Color.Green
        Me.tblControls.SetColumnSpan(lblVDomain, 2)
        lblVDomain.Dock = System.Windows.Forms.DockStyle.Fill
        lblVDomain.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        lblVDomain.ForeColor = System.Drawing.Color.White
        lblVDomain.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        lblVDomain.Location = New System.Drawing.Point(1, 76)
        lblVDomain.Margin = New System.Windows.Forms.Padding(0)
        lblVDomain.Name = "lblVDomain"
        lblVDomain.Size = New System.Drawing.Size(198, 34)
        lblVDomain.TabIndex = 2
        lblVDomain.Text = "  V-Domain"
        lblVDomain.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUDomain
        '
        lblUDomain.BackColor = System.Drawing.Color.Maroon
        Me.tblControls.SetColumnSpan(lblUDomain, 2)
        lblUDomain.Dock = System.Windows.Forms.DockStyle.Fill
        lblUDomain.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        lblUDomain.ForeColor = System.Drawing.Color.White
        lblUDomain.ImageAlign = System.Drawing.ContentAlignment.MiddleRight
        lblUDomain.Location = New System.Drawing.Point(1, 1)
        lblUDomain.Margin = New System.Windows.Forms.Padding(0)
        lblUDomain.Name = "lblUDomain"
        lblUDomain.Size = New System.Drawing.Size(198, 34)
        lblUDomain.TabIndex = 0
        lblUDomain.Text = "  U-Domain"
        lblUDomain.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblUMin
        '
        lblUMin.Dock = System.Windows.Forms.DockStyle.Fill
        lblUMin.Location = New System.Drawing.Point(1, 36)
        lblUMin.Margin = New System.Windows.Forms.Padding(0)
        lblUMin.Name = "lblUMin"
        lblUMin.Size = New System.Drawing.Size(30, 18)
        lblUMin.TabIndex = 3
        lblUMin.Text = "min"
        '
        'tblControls
        '
        Me.tblControls.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.[Single]
        Me.tblControls.ColumnCount = 2
        Me.tblControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.tblControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblControls.Controls.Add(Me.numVMax, 1, 6)
        Me.tblControls.Controls.Add(Label3, 0, 6)
        Me.tblControls.Controls.Add(Me.numVMin, 1, 5)
        Me.tblControls.Controls.Add(Label2, 0, 5)
        Me.tblControls.Controls.Add(Me.numUMax, 1, 2)
        Me.tblControls.Controls.Add(Label1, 0, 2)
        Me.tblControls.Controls.Add(lblVDomain, 0, 4)
        Me.tblControls.Controls.Add(lblUDomain, 0, 0)
        Me.tblControls.Controls.Add(lblUMin, 0, 1)
        Me.tblControls.Controls.Add(Me.numUMin, 1, 1)
        Me.tblControls.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblControls.Location = New System.Drawing.Point(0, 0)
        Me.tblControls.Name = "tblControls"
        Me.tblControls.RowCount = 7
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 18.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 18.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 1.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 18.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 18.0!))
        Me.tblControls.Size = New System.Drawing.Size(200, 150)
        Me.tblControls.TabIndex = 0
        '
        'numVMax
        '
        Me.numVMax.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.numVMax.DecimalPlaces = 4
        Me.numVMax.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numVMax.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numVMax.Location = New System.Drawing.Point(32, 130)
        Me.numVMax.Margin = New System.Windows.Forms.Padding(0)
        Me.numVMax.Maximum = New Decimal(New Integer() {100000000, 0, 0, 0})
        Me.numVMax.Minimum = New Decimal(New Integer() {100000000, 0, 0, -2147483648})
        Me.numVMax.Name = "numVMax"
        Me.numVMax.Size = New System.Drawing.Size(167, 16)
        Me.numVMax.TabIndex = 10
        Me.numVMax.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'numVMin
        '
        Me.numVMin.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.numVMin.DecimalPlaces = 4
        Me.numVMin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numVMin.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numVMin.Location = New System.Drawing.Point(32, 111)
        Me.numVMin.Margin = New System.Windows.Forms.Padding(0)
        Me.numVMin.Maximum = New Decimal(New Integer() {100000000, 0, 0, 0})
        Me.numVMin.Minimum = New Decimal(New Integer() {100000000, 0, 0, -2147483648})
        Me.numVMin.Name = "numVMin"
        Me.numVMin.Size = New System.Drawing.Size(167, 16)
        Me.numVMin.TabIndex = 8
        Me.numVMin.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'numUMax
        '
        Me.numUMax.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.numUMax.DecimalPlaces = 4
        Me.numUMax.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numUMax.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numUMax.Location = New System.Drawing.Point(32, 55)
        Me.numUMax.Margin = New System.Windows.Forms.Padding(0)
        Me.numUMax.Maximum = New Decimal(New Integer() {100000000, 0, 0, 0})
        Me.numUMax.Minimum = New Decimal(New Integer() {100000000, 0, 0, -2147483648})
        Me.numUMax.Name = "numUMax"
        Me.numUMax.Size = New System.Drawing.Size(167, 16)
        Me.numUMax.TabIndex = 6
        Me.numUMax.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'numUMin
        '
        Me.numUMin.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.numUMin.DecimalPlaces = 4
        Me.numUMin.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numUMin.Increment = New Decimal(New Integer() {1, 0, 0, 65536})
        Me.numUMin.Location = New System.Drawing.Point(32, 36)
        Me.numUMin.Margin = New System.Windows.Forms.Padding(0)
        Me.numUMin.Maximum = New Decimal(New Integer() {100000000, 0, 0, 0})
        Me.numUMin.Minimum = New Decimal(New Integer() {100000000, 0, 0, -2147483648})
        Me.numUMin.Name = "numUMin"
        Me.numUMin.Size = New System.Drawing.Size(167, 16)
        Me.numUMin.TabIndex = 4
        Me.numUMin.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'GH_Interval2DPicker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Controls.Add(Me.tblControls)
        Me.Name = "GH_Interval2DPicker"
        Me.Size = New System.Drawing.Size(200, 150)
        Me.tblControls.ResumeLayout(False)
        CType(Me.numVMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numVMin, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numUMax, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numUMin, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tblControls As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents numUMin As System.Windows.Forms.NumericUpDown
    Friend WithEvents numUMax As System.Windows.Forms.NumericUpDown
    Friend WithEvents numVMin As System.Windows.Forms.NumericUpDown
    Friend WithEvents numVMax As System.Windows.Forms.NumericUpDown

End Class
End Namespace
