<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Galapagos_MutationUI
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
        Me.components = New System.ComponentModel.Container
        Dim tblUI As System.Windows.Forms.TableLayoutPanel
        Dim lblRange As System.Windows.Forms.Label
        Dim lblFrequency As System.Windows.Forms.Label
        Me.numRange = New System.Windows.Forms.NumericUpDown
        Me.numFrequency = New System.Windows.Forms.NumericUpDown
        Me.lblClose = New System.Windows.Forms.Label
        Me.pnlSep = New System.Windows.Forms.Panel
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        tblUI = New System.Windows.Forms.TableLayoutPanel
        lblRange = New System.Windows.Forms.Label
        lblFrequency = New System.Windows.Forms.Label
        tblUI.SuspendLayout()
        CType(Me.numRange, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.numFrequency, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'tblUI
        '
        tblUI.ColumnCount = 6
        tblUI.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        tblUI.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        tblUI.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        tblUI.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        tblUI.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
        tblUI.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        tblUI.Controls.Add(Me.numRange, 3, 0)
        tblUI.Controls.Add(lblRange, 2, 0)
        tblUI.Controls.Add(lblFrequency, 0, 0)
        tblUI.Controls.Add(Me.numFrequency, 1, 0)
        tblUI.Controls.Add(Me.lblClose, 5, 0)
        tblUI.Controls.Add(Me.pnlSep, 0, 1)
        tblUI.Dock = System.Windows.Forms.DockStyle.Fill
        tblUI.Location = New System.Drawing.Point(0, 0)
        tblUI.Name = "tblUI"
        tblUI.RowCount = 2
        tblUI.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        tblUI.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 1.0!))
        tblUI.Size = New System.Drawing.Size(358, 21)
        tblUI.TabIndex = 0
        '
        'numRange
        '
        Me.numRange.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numRange.Location = New System.Drawing.Point(244, 0)
        Me.numRange.Margin = New System.Windows.Forms.Padding(0)
        Me.numRange.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numRange.Name = "numRange"
        Me.numRange.Size = New System.Drawing.Size(84, 20)
        Me.numRange.TabIndex = 3
        Me.numRange.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.ToolTip.SetToolTip(Me.numRange, "Strength (percentage) of mutation.")
        Me.numRange.Value = New Decimal(New Integer() {10, 0, 0, 0})
        '
        'lblRange
        '
        lblRange.Dock = System.Windows.Forms.DockStyle.Fill
        lblRange.Location = New System.Drawing.Point(165, 1)
        lblRange.Margin = New System.Windows.Forms.Padding(1, 1, 5, 1)
        lblRange.Name = "Label1"
        lblRange.Size = New System.Drawing.Size(74, 18)
        lblRange.TabIndex = 2
        lblRange.Text = "Strength"
        lblRange.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lblFrequency
        '
        lblFrequency.Dock = System.Windows.Forms.DockStyle.Fill
        lblFrequency.Location = New System.Drawing.Point(1, 1)
        lblFrequency.Margin = New System.Windows.Forms.Padding(1, 1, 5, 1)
        lblFrequency.Name = "lblFrequency"
        lblFrequency.Size = New System.Drawing.Size(74, 18)
        lblFrequency.TabIndex = 0
        lblFrequency.Text = "Frequency"
        lblFrequency.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'numFrequency
        '
        Me.numFrequency.Dock = System.Windows.Forms.DockStyle.Fill
        Me.numFrequency.Location = New System.Drawing.Point(80, 0)
        Me.numFrequency.Margin = New System.Windows.Forms.Padding(0)
        Me.numFrequency.Maximum = New Decimal(New Integer() {1000000, 0, 0, 0})
        Me.numFrequency.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.numFrequency.Name = "numFrequency"
        Me.numFrequency.Size = New System.Drawing.Size(84, 20)
        Me.numFrequency.TabIndex = 1
        Me.numFrequency.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.numFrequency.ThousandsSeparator = True
        Me.ToolTip.SetToolTip(Me.numFrequency, "The frequency defines the average group size of genomes that receive a single mut" & _
                "ation")
        Me.numFrequency.Value = New Decimal(New Integer() {100, 0, 0, 0})
        '
        'lblClose
        '
        Me.lblClose.AutoSize = True
        Me.lblClose.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblClose.Image = My.Resources.Resources.Target_Minimize
        Me.lblClose.Location = New System.Drawing.Point(339, 1)
        Me.lblClose.Margin = New System.Windows.Forms.Padding(1)
        Me.lblClose.Name = "lblClose"
        Me.lblClose.Size = New System.Drawing.Size(18, 18)
        Me.lblClose.TabIndex = 4
        Me.ToolTip.SetToolTip(Me.lblClose, "Remove this Mutator")
        '
        'pnlSep
        '
        Me.pnlSep.BackColor = System.Drawing.SystemColors.ControlDark
        tblUI.SetColumnSpan(Me.pnlSep, 6)
        Me.pnlSep.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlSep.Location = New System.Drawing.Point(0, 20)
        Me.pnlSep.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlSep.Name = "pnlSep"
        Me.pnlSep.Size = New System.Drawing.Size(358, 1)
        Me.pnlSep.TabIndex = 5
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 32000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'Galapagos_MutationUI
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(tblUI)
        Me.Name = "Galapagos_MutationUI"
        Me.Size = New System.Drawing.Size(358, 21)
        tblUI.ResumeLayout(False)
        tblUI.PerformLayout()
        CType(Me.numRange, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.numFrequency, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Private WithEvents numFrequency As System.Windows.Forms.NumericUpDown
    Private WithEvents numRange As System.Windows.Forms.NumericUpDown
    Private WithEvents lblClose As System.Windows.Forms.Label
    Friend WithEvents pnlSep As System.Windows.Forms.Panel
End Class
