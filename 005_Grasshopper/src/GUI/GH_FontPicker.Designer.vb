Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_FontPicker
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
    Me.LayoutTable = New System.Windows.Forms.TableLayoutPanel()
    Me.StyleLabel = New System.Windows.Forms.Label()
    Me.FilterText = New System.Windows.Forms.TextBox()
    Me.FilterLabel = New System.Windows.Forms.Label()
    Me.DisplayLabel = New System.Windows.Forms.Label()
    Me.SizeScroller = New Grasshopper.GUI.Base.GH_DigitScroller()
    Me.FontList = New Grasshopper.GUI.GH_FontList()
    Me.SizeLabel = New System.Windows.Forms.Label()
    Me.DisplayText = New System.Windows.Forms.TextBox()
    Me.StyleTable = New System.Windows.Forms.TableLayoutPanel()
    Me.ItalicCheck = New System.Windows.Forms.CheckBox()
    Me.BoldCheck = New System.Windows.Forms.CheckBox()
    Me.FontScroller = New Grasshopper.GUI.GH_FontScroller()
    Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
    Me.LayoutTable.SuspendLayout()
    Me.StyleTable.SuspendLayout()
    Me.SuspendLayout()
    '
    'LayoutTable
    '
    Me.LayoutTable.ColumnCount = 2
    Me.LayoutTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
    Me.LayoutTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.LayoutTable.Controls.Add(Me.StyleLabel, 0, 1)
    Me.LayoutTable.Controls.Add(Me.FilterText, 1, 3)
    Me.LayoutTable.Controls.Add(Me.FilterLabel, 0, 3)
    Me.LayoutTable.Controls.Add(Me.DisplayLabel, 0, 2)
    Me.LayoutTable.Controls.Add(Me.SizeScroller, 1, 0)
    Me.LayoutTable.Controls.Add(Me.FontList, 0, 4)
    Me.LayoutTable.Controls.Add(Me.SizeLabel, 0, 0)
    Me.LayoutTable.Controls.Add(Me.DisplayText, 1, 2)
    Me.LayoutTable.Controls.Add(Me.StyleTable, 1, 1)
    Me.LayoutTable.Controls.Add(Me.FontScroller, 0, 5)
    Me.LayoutTable.Dock = System.Windows.Forms.DockStyle.Fill
    Me.LayoutTable.Location = New System.Drawing.Point(0, 0)
    Me.LayoutTable.Margin = New System.Windows.Forms.Padding(12, 12, 12, 12)
    Me.LayoutTable.Name = "LayoutTable"
    Me.LayoutTable.RowCount = 6
    Me.LayoutTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
    Me.LayoutTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
    Me.LayoutTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
    Me.LayoutTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 48.0!))
    Me.LayoutTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.LayoutTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 200.0!))
    Me.LayoutTable.Size = New System.Drawing.Size(678, 1417)
    Me.LayoutTable.TabIndex = 2
    '
    'StyleLabel
    '
    Me.StyleLabel.AutoSize = True
    Me.StyleLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.StyleLabel.Location = New System.Drawing.Point(4, 52)
    Me.StyleLabel.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.StyleLabel.Name = "StyleLabel"
    Me.StyleLabel.Size = New System.Drawing.Size(89, 40)
    Me.StyleLabel.TabIndex = 11
    Me.StyleLabel.Text = "Style:"
    Me.StyleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'FilterText
    '
    Me.FilterText.Dock = System.Windows.Forms.DockStyle.Fill
    Me.FilterText.Location = New System.Drawing.Point(101, 148)
    Me.FilterText.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.FilterText.Name = "FilterText"
    Me.FilterText.Size = New System.Drawing.Size(573, 31)
    Me.FilterText.TabIndex = 10
    Me.FilterText.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    Me.ToolTip.SetToolTip(Me.FilterText, "Use a search string (wildcards allowed) to filter all available fonts")
    '
    'FilterLabel
    '
    Me.FilterLabel.AutoSize = True
    Me.FilterLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.FilterLabel.Location = New System.Drawing.Point(4, 148)
    Me.FilterLabel.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.FilterLabel.Name = "FilterLabel"
    Me.FilterLabel.Size = New System.Drawing.Size(89, 40)
    Me.FilterLabel.TabIndex = 8
    Me.FilterLabel.Text = "Filter:"
    Me.FilterLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'DisplayLabel
    '
    Me.DisplayLabel.AutoSize = True
    Me.DisplayLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.DisplayLabel.Location = New System.Drawing.Point(4, 100)
    Me.DisplayLabel.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.DisplayLabel.Name = "DisplayLabel"
    Me.DisplayLabel.Size = New System.Drawing.Size(89, 40)
    Me.DisplayLabel.TabIndex = 7
    Me.DisplayLabel.Text = "Display:"
    Me.DisplayLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'SizeScroller
    '
    Me.SizeScroller.AllowRadixDrag = False
    Me.SizeScroller.AllowTextInput = True
    Me.SizeScroller.DecimalPlaces = 1
    Me.SizeScroller.Digits = 5
    Me.SizeScroller.Dock = System.Windows.Forms.DockStyle.Fill
    Me.SizeScroller.Location = New System.Drawing.Point(101, 4)
    Me.SizeScroller.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.SizeScroller.MaximumValue = New Decimal(New Integer() {1000, 0, 0, 0})
    Me.SizeScroller.MinimumValue = New Decimal(New Integer() {1, 0, 0, 0})
    Me.SizeScroller.Name = "SizeScroller"
    Me.SizeScroller.Prefix = ""
    Me.SizeScroller.Radix = 4
    Me.SizeScroller.ShowTextInputOnDoubleClick = True
    Me.SizeScroller.ShowTextInputOnKeyDown = True
    Me.SizeScroller.Size = New System.Drawing.Size(573, 40)
    Me.SizeScroller.Suffix = "pt"
    Me.SizeScroller.TabIndex = 1
    Me.ToolTip.SetToolTip(Me.SizeScroller, "Specify the size of the font in points")
    Me.SizeScroller.Value = New Decimal(New Integer() {100, 0, 0, 65536})
    '
    'FontList
    '
    Me.FontList.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.LayoutTable.SetColumnSpan(Me.FontList, 2)
    Me.FontList.DisplayText = ""
    Me.FontList.Dock = System.Windows.Forms.DockStyle.Fill
    Me.FontList.Filter = ""
    Me.FontList.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.2!)
    Me.FontList.FontSize = 8.2!
    Me.FontList.FontStyle = System.Drawing.FontStyle.Regular
    Me.FontList.Location = New System.Drawing.Point(4, 196)
    Me.FontList.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.FontList.Name = "FontList"
    Me.FontList.Size = New System.Drawing.Size(670, 1017)
    Me.FontList.TabIndex = 5
    '
    'SizeLabel
    '
    Me.SizeLabel.AutoSize = True
    Me.SizeLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.SizeLabel.Location = New System.Drawing.Point(4, 4)
    Me.SizeLabel.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.SizeLabel.Name = "SizeLabel"
    Me.SizeLabel.Size = New System.Drawing.Size(89, 40)
    Me.SizeLabel.TabIndex = 6
    Me.SizeLabel.Text = "Size:"
    Me.SizeLabel.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'DisplayText
    '
    Me.DisplayText.Dock = System.Windows.Forms.DockStyle.Fill
    Me.DisplayText.Location = New System.Drawing.Point(101, 100)
    Me.DisplayText.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.DisplayText.Name = "DisplayText"
    Me.DisplayText.Size = New System.Drawing.Size(573, 31)
    Me.DisplayText.TabIndex = 9
    Me.DisplayText.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    Me.ToolTip.SetToolTip(Me.DisplayText, "Set the display text in stead of the font name")
    '
    'StyleTable
    '
    Me.StyleTable.ColumnCount = 2
    Me.StyleTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.StyleTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.StyleTable.Controls.Add(Me.ItalicCheck, 1, 0)
    Me.StyleTable.Controls.Add(Me.BoldCheck, 0, 0)
    Me.StyleTable.Dock = System.Windows.Forms.DockStyle.Fill
    Me.StyleTable.Location = New System.Drawing.Point(97, 48)
    Me.StyleTable.Margin = New System.Windows.Forms.Padding(0)
    Me.StyleTable.Name = "StyleTable"
    Me.StyleTable.RowCount = 1
    Me.StyleTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.StyleTable.Size = New System.Drawing.Size(581, 48)
    Me.StyleTable.TabIndex = 12
    '
    'ItalicCheck
    '
    Me.ItalicCheck.Appearance = System.Windows.Forms.Appearance.Button
    Me.ItalicCheck.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ItalicCheck.Location = New System.Drawing.Point(290, 0)
    Me.ItalicCheck.Margin = New System.Windows.Forms.Padding(0)
    Me.ItalicCheck.Name = "ItalicCheck"
    Me.ItalicCheck.Size = New System.Drawing.Size(291, 48)
    Me.ItalicCheck.TabIndex = 1
    Me.ItalicCheck.Text = "Italic"
    Me.ItalicCheck.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    Me.ItalicCheck.UseVisualStyleBackColor = True
    '
    'BoldCheck
    '
    Me.BoldCheck.Appearance = System.Windows.Forms.Appearance.Button
    Me.BoldCheck.Dock = System.Windows.Forms.DockStyle.Fill
    Me.BoldCheck.Location = New System.Drawing.Point(0, 0)
    Me.BoldCheck.Margin = New System.Windows.Forms.Padding(0)
    Me.BoldCheck.Name = "BoldCheck"
    Me.BoldCheck.Size = New System.Drawing.Size(290, 48)
    Me.BoldCheck.TabIndex = 0
    Me.BoldCheck.Text = "Bold"
    Me.BoldCheck.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    Me.BoldCheck.UseVisualStyleBackColor = True
    '
    'FontScroller
    '
    Me.FontScroller.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.LayoutTable.SetColumnSpan(Me.FontScroller, 2)
    Me.FontScroller.Dock = System.Windows.Forms.DockStyle.Fill
    Me.FontScroller.Font = New System.Drawing.Font("Microsoft Sans Serif", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.FontScroller.Location = New System.Drawing.Point(4, 1221)
    Me.FontScroller.Margin = New System.Windows.Forms.Padding(4, 4, 4, 4)
    Me.FontScroller.Name = "FontScroller"
    Me.FontScroller.PostPaintDelegate = Nothing
    Me.FontScroller.Size = New System.Drawing.Size(670, 192)
    Me.FontScroller.TabIndex = 13
    '
    'ToolTip
    '
    Me.ToolTip.AutoPopDelay = 32000
    Me.ToolTip.InitialDelay = 500
    Me.ToolTip.ReshowDelay = 100
    '
    'GH_FontPicker
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.LayoutTable)
    Me.Margin = New System.Windows.Forms.Padding(12, 12, 12, 12)
    Me.Name = "GH_FontPicker"
    Me.Size = New System.Drawing.Size(678, 1417)
    Me.LayoutTable.ResumeLayout(False)
    Me.LayoutTable.PerformLayout()
    Me.StyleTable.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents LayoutTable As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents SizeScroller As Grasshopper.GUI.Base.GH_DigitScroller
  Friend WithEvents FontList As Grasshopper.GUI.GH_FontList
  Friend WithEvents SizeLabel As System.Windows.Forms.Label
  Friend WithEvents DisplayLabel As System.Windows.Forms.Label
  Friend WithEvents FilterLabel As System.Windows.Forms.Label
  Friend WithEvents FilterText As System.Windows.Forms.TextBox
  Friend WithEvents DisplayText As System.Windows.Forms.TextBox
  Friend WithEvents StyleLabel As System.Windows.Forms.Label
  Friend WithEvents StyleTable As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents BoldCheck As System.Windows.Forms.CheckBox
  Friend WithEvents ItalicCheck As System.Windows.Forms.CheckBox
  Friend WithEvents FontScroller As GH_FontScroller
  Friend WithEvents ToolTip As System.Windows.Forms.ToolTip

End Class
End Namespace
