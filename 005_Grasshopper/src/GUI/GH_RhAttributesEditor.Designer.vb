Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_RhAttributesEditor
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
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.tblAtt = New System.Windows.Forms.TableLayoutPanel()
        Me.lblUserText = New System.Windows.Forms.Label()
        Me.chkGroup = New System.Windows.Forms.CheckBox()
        Me.lblGroup = New System.Windows.Forms.Label()
        Me.cmbMode = New System.Windows.Forms.ComboBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbDisplayMode = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblDecorations = New System.Windows.Forms.Label()
        Me.lblColour = New System.Windows.Forms.Label()
        Me.lblLayer = New System.Windows.Forms.Label()
        Me.lblName = New System.Windows.Forms.Label()
        Me.txtName = New System.Windows.Forms.TextBox()
        Me.tvwLayers = New System.Windows.Forms.TreeView()
        Me.pnlColour = New System.Windows.Forms.Panel()
        Me.chkLayerColour = New System.Windows.Forms.CheckBox()
        Me.pnlPicker = New Grasshopper.GUI.GH_DoubleBufferedPanel()
        Me.cmbDecorations = New System.Windows.Forms.ComboBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.txtUserTextValue = New System.Windows.Forms.TextBox()
        Me.txtUserTextKey = New System.Windows.Forms.TextBox()
        Me.pnlButtons.SuspendLayout()
        Me.tblAtt.SuspendLayout()
        Me.pnlColour.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnOK)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(3, 352)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.pnlButtons.Size = New System.Drawing.Size(275, 32)
        Me.pnlButtons.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(115, 8)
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
        Me.btnCancel.Location = New System.Drawing.Point(195, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'tblAtt
        '
        Me.tblAtt.ColumnCount = 2
        Me.tblAtt.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.tblAtt.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblAtt.Controls.Add(Me.lblUserText, 0, 7)
        Me.tblAtt.Controls.Add(Me.chkGroup, 1, 6)
        Me.tblAtt.Controls.Add(Me.lblGroup, 0, 6)
        Me.tblAtt.Controls.Add(Me.cmbMode, 1, 5)
        Me.tblAtt.Controls.Add(Me.Label2, 0, 5)
        Me.tblAtt.Controls.Add(Me.cmbDisplayMode, 1, 4)
        Me.tblAtt.Controls.Add(Me.Label1, 0, 4)
        Me.tblAtt.Controls.Add(Me.lblDecorations, 0, 3)
        Me.tblAtt.Controls.Add(Me.lblColour, 0, 2)
        Me.tblAtt.Controls.Add(Me.lblLayer, 0, 1)
        Me.tblAtt.Controls.Add(Me.lblName, 0, 0)
        Me.tblAtt.Controls.Add(Me.txtName, 1, 0)
        Me.tblAtt.Controls.Add(Me.tvwLayers, 1, 1)
        Me.tblAtt.Controls.Add(Me.pnlColour, 1, 2)
        Me.tblAtt.Controls.Add(Me.cmbDecorations, 1, 3)
        Me.tblAtt.Controls.Add(Me.TableLayoutPanel1, 1, 7)
        Me.tblAtt.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblAtt.Location = New System.Drawing.Point(3, 3)
        Me.tblAtt.Name = "tblAtt"
        Me.tblAtt.RowCount = 8
        Me.tblAtt.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblAtt.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblAtt.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblAtt.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblAtt.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblAtt.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblAtt.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblAtt.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.tblAtt.Size = New System.Drawing.Size(275, 349)
        Me.tblAtt.TabIndex = 1
        '
        'lblUserText
        '
        Me.lblUserText.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblUserText.Location = New System.Drawing.Point(3, 309)
        Me.lblUserText.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblUserText.Name = "lblUserText"
        Me.lblUserText.Size = New System.Drawing.Size(77, 40)
        Me.lblUserText.TabIndex = 14
        Me.lblUserText.Text = "User Text"
        Me.lblUserText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkGroup
        '
        Me.chkGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkGroup.Location = New System.Drawing.Point(83, 290)
        Me.chkGroup.Margin = New System.Windows.Forms.Padding(3, 1, 0, 1)
        Me.chkGroup.Name = "chkGroup"
        Me.chkGroup.Size = New System.Drawing.Size(192, 18)
        Me.chkGroup.TabIndex = 13
        Me.chkGroup.Text = "Yes, please"
        Me.chkGroup.UseVisualStyleBackColor = True
        '
        'lblGroup
        '
        Me.lblGroup.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblGroup.Location = New System.Drawing.Point(3, 289)
        Me.lblGroup.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblGroup.Name = "lblGroup"
        Me.lblGroup.Size = New System.Drawing.Size(77, 20)
        Me.lblGroup.TabIndex = 12
        Me.lblGroup.Text = "Group"
        Me.lblGroup.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmbMode
        '
        Me.cmbMode.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmbMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMode.FormattingEnabled = True
        Me.cmbMode.Items.AddRange(New Object() {"Normal", "Locked", "Hidden"})
        Me.cmbMode.Location = New System.Drawing.Point(80, 269)
        Me.cmbMode.Margin = New System.Windows.Forms.Padding(0)
        Me.cmbMode.Name = "cmbMode"
        Me.cmbMode.Size = New System.Drawing.Size(195, 21)
        Me.cmbMode.TabIndex = 11
        '
        'Label2
        '
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label2.Location = New System.Drawing.Point(3, 269)
        Me.Label2.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(77, 20)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "Mode"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmbDisplayMode
        '
        Me.cmbDisplayMode.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmbDisplayMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDisplayMode.FormattingEnabled = True
        Me.cmbDisplayMode.Location = New System.Drawing.Point(80, 249)
        Me.cmbDisplayMode.Margin = New System.Windows.Forms.Padding(0)
        Me.cmbDisplayMode.Name = "cmbDisplayMode"
        Me.cmbDisplayMode.Size = New System.Drawing.Size(195, 21)
        Me.cmbDisplayMode.TabIndex = 9
        '
        'Label1
        '
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Location = New System.Drawing.Point(3, 249)
        Me.Label1.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(77, 20)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Display"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblDecorations
        '
        Me.lblDecorations.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDecorations.Location = New System.Drawing.Point(3, 229)
        Me.lblDecorations.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblDecorations.Name = "lblDecorations"
        Me.lblDecorations.Size = New System.Drawing.Size(77, 20)
        Me.lblDecorations.TabIndex = 6
        Me.lblDecorations.Text = "Decorations"
        Me.lblDecorations.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblColour
        '
        Me.lblColour.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblColour.Location = New System.Drawing.Point(3, 209)
        Me.lblColour.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblColour.Name = "lblColour"
        Me.lblColour.Size = New System.Drawing.Size(77, 20)
        Me.lblColour.TabIndex = 4
        Me.lblColour.Text = "Colour"
        Me.lblColour.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLayer
        '
        Me.lblLayer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLayer.Location = New System.Drawing.Point(3, 20)
        Me.lblLayer.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblLayer.Name = "lblLayer"
        Me.lblLayer.Size = New System.Drawing.Size(77, 189)
        Me.lblLayer.TabIndex = 2
        Me.lblLayer.Text = "Layer"
        Me.lblLayer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblName
        '
        Me.lblName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblName.Location = New System.Drawing.Point(3, 0)
        Me.lblName.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(77, 20)
        Me.lblName.TabIndex = 0
        Me.lblName.Text = "Name"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtName
        '
        Me.txtName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtName.Location = New System.Drawing.Point(80, 0)
        Me.txtName.Margin = New System.Windows.Forms.Padding(0)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(195, 20)
        Me.txtName.TabIndex = 1
        '
        'tvwLayers
        '
        Me.tvwLayers.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvwLayers.HideSelection = False
        Me.tvwLayers.Location = New System.Drawing.Point(80, 20)
        Me.tvwLayers.Margin = New System.Windows.Forms.Padding(0)
        Me.tvwLayers.Name = "tvwLayers"
        Me.tvwLayers.Size = New System.Drawing.Size(195, 189)
        Me.tvwLayers.TabIndex = 3
        '
        'pnlColour
        '
        Me.pnlColour.Controls.Add(Me.chkLayerColour)
        Me.pnlColour.Controls.Add(Me.pnlPicker)
        Me.pnlColour.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlColour.Location = New System.Drawing.Point(80, 209)
        Me.pnlColour.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlColour.Name = "pnlColour"
        Me.pnlColour.Padding = New System.Windows.Forms.Padding(4, 0, 0, 0)
        Me.pnlColour.Size = New System.Drawing.Size(195, 20)
        Me.pnlColour.TabIndex = 5
        '
        'chkLayerColour
        '
        Me.chkLayerColour.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkLayerColour.Location = New System.Drawing.Point(4, 0)
        Me.chkLayerColour.Margin = New System.Windows.Forms.Padding(3, 0, 0, 0)
        Me.chkLayerColour.Name = "chkLayerColour"
        Me.chkLayerColour.Size = New System.Drawing.Size(171, 20)
        Me.chkLayerColour.TabIndex = 0
        Me.chkLayerColour.Text = "By Layer"
        Me.chkLayerColour.UseVisualStyleBackColor = True
        '
        'pnlPicker
        '
        Me.pnlPicker.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlPicker.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlPicker.Location = New System.Drawing.Point(175, 0)
        Me.pnlPicker.Name = "pnlPicker"
        Me.pnlPicker.Size = New System.Drawing.Size(20, 20)
        Me.pnlPicker.TabIndex = 1
        '
        'cmbDecorations
        '
        Me.cmbDecorations.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmbDecorations.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDecorations.FormattingEnabled = True
        Me.cmbDecorations.Items.AddRange(New Object() {"None", "ArrowAtStart", "ArrowAtEnd", "ArrowAtBothEnds"})
        Me.cmbDecorations.Location = New System.Drawing.Point(80, 229)
        Me.cmbDecorations.Margin = New System.Windows.Forms.Padding(0)
        Me.cmbDecorations.Name = "cmbDecorations"
        Me.cmbDecorations.Size = New System.Drawing.Size(195, 21)
        Me.cmbDecorations.TabIndex = 7
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.txtUserTextValue, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.txtUserTextKey, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(80, 309)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(195, 40)
        Me.TableLayoutPanel1.TabIndex = 15
        '
        'txtUserTextValue
        '
        Me.txtUserTextValue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtUserTextValue.ForeColor = System.Drawing.SystemColors.Control
        Me.txtUserTextValue.Location = New System.Drawing.Point(0, 20)
        Me.txtUserTextValue.Margin = New System.Windows.Forms.Padding(0)
        Me.txtUserTextValue.Name = "txtUserTextValue"
        Me.txtUserTextValue.Size = New System.Drawing.Size(195, 20)
        Me.txtUserTextValue.TabIndex = 3
        Me.txtUserTextValue.Text = "<value>"
        '
        'txtUserTextKey
        '
        Me.txtUserTextKey.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtUserTextKey.ForeColor = System.Drawing.SystemColors.Control
        Me.txtUserTextKey.Location = New System.Drawing.Point(0, 0)
        Me.txtUserTextKey.Margin = New System.Windows.Forms.Padding(0)
        Me.txtUserTextKey.Name = "txtUserTextKey"
        Me.txtUserTextKey.Size = New System.Drawing.Size(195, 20)
        Me.txtUserTextKey.TabIndex = 2
        Me.txtUserTextKey.Text = "<key>"
        '
        'GH_RhAttributesEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(281, 387)
        Me.Controls.Add(Me.tblAtt)
        Me.Controls.Add(Me.pnlButtons)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(175, 200)
        Me.Name = "GH_RhAttributesEditor"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Attributes"
        Me.pnlButtons.ResumeLayout(False)
        Me.tblAtt.ResumeLayout(False)
        Me.tblAtt.PerformLayout()
        Me.pnlColour.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents tblAtt As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents lblLayer As System.Windows.Forms.Label
    Friend WithEvents tvwLayers As System.Windows.Forms.TreeView
    Friend WithEvents lblColour As System.Windows.Forms.Label
    Friend WithEvents pnlColour As System.Windows.Forms.Panel
    Friend WithEvents chkLayerColour As System.Windows.Forms.CheckBox
    Friend WithEvents pnlPicker As Grasshopper.GUI.GH_DoubleBufferedPanel
    Friend WithEvents lblDecorations As System.Windows.Forms.Label
    Friend WithEvents cmbDecorations As System.Windows.Forms.ComboBox
    Friend WithEvents cmbDisplayMode As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbMode As System.Windows.Forms.ComboBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents chkGroup As System.Windows.Forms.CheckBox
    Friend WithEvents lblGroup As System.Windows.Forms.Label
    Friend WithEvents lblUserText As System.Windows.Forms.Label
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents txtUserTextKey As System.Windows.Forms.TextBox
    Friend WithEvents txtUserTextValue As System.Windows.Forms.TextBox
End Class
End Namespace
