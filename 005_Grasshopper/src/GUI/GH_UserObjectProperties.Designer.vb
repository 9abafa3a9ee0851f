Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_UserObjectProperties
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
    Me.components = New System.ComponentModel.Container
    Dim lblName As System.Windows.Forms.Label
    Dim lblNickName As System.Windows.Forms.Label
    Dim lblDescription As System.Windows.Forms.Label
    Dim lblCategory As System.Windows.Forms.Label
    Dim lblSubCategory As System.Windows.Forms.Label
    Dim pnlExposure As System.Windows.Forms.Label
    Dim lblIcon As System.Windows.Forms.Label
    Dim pnlButtons As System.Windows.Forms.Panel
    Dim tblLayout As System.Windows.Forms.TableLayoutPanel
    Dim tblExposure As System.Windows.Forms.TableLayoutPanel
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GH_UserObjectProperties))
    Me.btnOK = New System.Windows.Forms.Button
    Me.btnCancel = New System.Windows.Forms.Button
    Me.cmbCategory = New System.Windows.Forms.ComboBox
    Me.txtDescription = New System.Windows.Forms.TextBox
    Me.txtNickName = New System.Windows.Forms.TextBox
    Me.txtName = New System.Windows.Forms.TextBox
    Me.chkDropDown = New System.Windows.Forms.CheckBox
    Me.chkHidden = New System.Windows.Forms.CheckBox
    Me.lblSection = New System.Windows.Forms.Label
    Me.SliderSection = New Grasshopper.GUI.GH_Slider
    Me.cmbSubCategory = New System.Windows.Forms.ComboBox
    Me.pckIcon = New Grasshopper.GUI.GH_IconPicker
    Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
    lblName = New System.Windows.Forms.Label
    lblNickName = New System.Windows.Forms.Label
    lblDescription = New System.Windows.Forms.Label
    lblCategory = New System.Windows.Forms.Label
    lblSubCategory = New System.Windows.Forms.Label
    pnlExposure = New System.Windows.Forms.Label
    lblIcon = New System.Windows.Forms.Label
    pnlButtons = New System.Windows.Forms.Panel
    tblLayout = New System.Windows.Forms.TableLayoutPanel
    tblExposure = New System.Windows.Forms.TableLayoutPanel
    pnlButtons.SuspendLayout()
    tblLayout.SuspendLayout()
    tblExposure.SuspendLayout()
    Me.SuspendLayout()
    '
    'lblName
    '
    lblName.Dock = System.Windows.Forms.DockStyle.Fill
    lblName.Location = New System.Drawing.Point(3, 3)
    lblName.Margin = New System.Windows.Forms.Padding(1)
    lblName.Name = "lblName"
    lblName.Size = New System.Drawing.Size(98, 20)
    lblName.TabIndex = 0
    lblName.Text = "Name"
    lblName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'lblNickName
    '
    lblNickName.Dock = System.Windows.Forms.DockStyle.Fill
    lblNickName.Location = New System.Drawing.Point(3, 27)
    lblNickName.Margin = New System.Windows.Forms.Padding(1)
    lblNickName.Name = "lblNickName"
    lblNickName.Size = New System.Drawing.Size(98, 20)
    lblNickName.TabIndex = 2
    lblNickName.Text = "Nickname"
    lblNickName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'lblDescription
    '
    lblDescription.Dock = System.Windows.Forms.DockStyle.Fill
    lblDescription.Location = New System.Drawing.Point(3, 51)
    lblDescription.Margin = New System.Windows.Forms.Padding(1)
    lblDescription.Name = "Label1"
    lblDescription.Size = New System.Drawing.Size(98, 42)
    lblDescription.TabIndex = 4
    lblDescription.Text = "Description"
    lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'lblCategory
    '
    lblCategory.Dock = System.Windows.Forms.DockStyle.Fill
    lblCategory.Location = New System.Drawing.Point(3, 97)
    lblCategory.Margin = New System.Windows.Forms.Padding(1)
    lblCategory.Name = "lblCategory"
    lblCategory.Size = New System.Drawing.Size(98, 20)
    lblCategory.TabIndex = 6
    lblCategory.Text = "Category"
    lblCategory.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'lblSubCategory
    '
    lblSubCategory.Dock = System.Windows.Forms.DockStyle.Fill
    lblSubCategory.Location = New System.Drawing.Point(3, 121)
    lblSubCategory.Margin = New System.Windows.Forms.Padding(1)
    lblSubCategory.Name = "lblSubCategory"
    lblSubCategory.Size = New System.Drawing.Size(98, 20)
    lblSubCategory.TabIndex = 8
    lblSubCategory.Text = "Sub-Category"
    lblSubCategory.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'pnlExposure
    '
    pnlExposure.Dock = System.Windows.Forms.DockStyle.Fill
    pnlExposure.Location = New System.Drawing.Point(3, 145)
    pnlExposure.Margin = New System.Windows.Forms.Padding(1)
    pnlExposure.Name = "Label2"
    pnlExposure.Size = New System.Drawing.Size(98, 98)
    pnlExposure.TabIndex = 10
    pnlExposure.Text = "Exposure"
    pnlExposure.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'lblIcon
    '
    lblIcon.Dock = System.Windows.Forms.DockStyle.Fill
    lblIcon.Location = New System.Drawing.Point(3, 247)
    lblIcon.Margin = New System.Windows.Forms.Padding(1)
    lblIcon.Name = "lblIcon"
    lblIcon.Size = New System.Drawing.Size(98, 39)
    lblIcon.TabIndex = 15
    lblIcon.Text = "Icon"
    lblIcon.TextAlign = System.Drawing.ContentAlignment.MiddleRight
    '
    'pnlButtons
    '
    pnlButtons.Controls.Add(Me.btnOK)
    pnlButtons.Controls.Add(Me.btnCancel)
    pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
    pnlButtons.Location = New System.Drawing.Point(3, 291)
    pnlButtons.Name = "pnlButtons"
    pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    pnlButtons.Size = New System.Drawing.Size(302, 32)
    pnlButtons.TabIndex = 0
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(142, 8)
    Me.btnOK.Name = "btnOK"
    Me.btnOK.Size = New System.Drawing.Size(80, 24)
    Me.btnOK.TabIndex = 14
    Me.btnOK.Text = "OK"
    Me.btnOK.UseVisualStyleBackColor = True
    '
    'btnCancel
    '
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnCancel.Location = New System.Drawing.Point(222, 8)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(80, 24)
    Me.btnCancel.TabIndex = 15
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'tblLayout
    '
    tblLayout.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.[Inset]
    tblLayout.ColumnCount = 2
    tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
    tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    tblLayout.Controls.Add(Me.cmbCategory, 1, 3)
    tblLayout.Controls.Add(lblIcon, 0, 6)
    tblLayout.Controls.Add(pnlExposure, 0, 5)
    tblLayout.Controls.Add(lblSubCategory, 0, 4)
    tblLayout.Controls.Add(lblCategory, 0, 3)
    tblLayout.Controls.Add(Me.txtDescription, 1, 2)
    tblLayout.Controls.Add(lblDescription, 0, 2)
    tblLayout.Controls.Add(Me.txtNickName, 1, 1)
    tblLayout.Controls.Add(lblNickName, 0, 1)
    tblLayout.Controls.Add(lblName, 0, 0)
    tblLayout.Controls.Add(Me.txtName, 1, 0)
    tblLayout.Controls.Add(tblExposure, 1, 5)
    tblLayout.Controls.Add(Me.cmbSubCategory, 1, 4)
    tblLayout.Controls.Add(Me.pckIcon, 1, 6)
    tblLayout.Dock = System.Windows.Forms.DockStyle.Fill
    tblLayout.Location = New System.Drawing.Point(3, 3)
    tblLayout.Name = "tblLayout"
    tblLayout.RowCount = 7
    tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 44.0!))
    tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
    tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 41.0!))
    tblLayout.Size = New System.Drawing.Size(302, 288)
    tblLayout.TabIndex = 1
    '
    'cmbCategory
    '
    Me.cmbCategory.Dock = System.Windows.Forms.DockStyle.Fill
    Me.cmbCategory.FormattingEnabled = True
    Me.cmbCategory.Location = New System.Drawing.Point(104, 96)
    Me.cmbCategory.Margin = New System.Windows.Forms.Padding(0)
    Me.cmbCategory.Name = "cmbCategory"
    Me.cmbCategory.Size = New System.Drawing.Size(196, 21)
    Me.cmbCategory.TabIndex = 4
    Me.cmbCategory.Text = "<category>"
    '
    'txtDescription
    '
    Me.txtDescription.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtDescription.Location = New System.Drawing.Point(105, 51)
    Me.txtDescription.Margin = New System.Windows.Forms.Padding(1)
    Me.txtDescription.Multiline = True
    Me.txtDescription.Name = "txtDescription"
    Me.txtDescription.Size = New System.Drawing.Size(194, 42)
    Me.txtDescription.TabIndex = 3
    Me.txtDescription.Text = "<description>"
    Me.ToolTip.SetToolTip(Me.txtDescription, "The Description of the user object is visible in the object Tooltip")
    '
    'txtNickName
    '
    Me.txtNickName.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtNickName.Location = New System.Drawing.Point(105, 27)
    Me.txtNickName.Margin = New System.Windows.Forms.Padding(1)
    Me.txtNickName.Name = "txtNickName"
    Me.txtNickName.Size = New System.Drawing.Size(194, 20)
    Me.txtNickName.TabIndex = 2
    Me.txtNickName.Text = "<nickname>"
    Me.ToolTip.SetToolTip(Me.txtNickName, "The NickName of the user object can be changed by the user")
    '
    'txtName
    '
    Me.txtName.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtName.Location = New System.Drawing.Point(105, 3)
    Me.txtName.Margin = New System.Windows.Forms.Padding(1)
    Me.txtName.Name = "txtName"
    Me.txtName.Size = New System.Drawing.Size(194, 20)
    Me.txtName.TabIndex = 1
    Me.txtName.Text = "<name>"
    Me.ToolTip.SetToolTip(Me.txtName, "The Name of the user object is how it appears in the GUI.")
    '
    'tblExposure
    '
    tblExposure.ColumnCount = 1
    tblExposure.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    tblExposure.Controls.Add(Me.chkDropDown, 0, 1)
    tblExposure.Controls.Add(Me.chkHidden, 0, 0)
    tblExposure.Controls.Add(Me.lblSection, 0, 3)
    tblExposure.Controls.Add(Me.SliderSection, 0, 4)
    tblExposure.Dock = System.Windows.Forms.DockStyle.Fill
    tblExposure.Location = New System.Drawing.Point(104, 144)
    tblExposure.Margin = New System.Windows.Forms.Padding(0)
    tblExposure.Name = "tblExposure"
    tblExposure.RowCount = 5
    tblExposure.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
    tblExposure.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
    tblExposure.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 10.0!))
    tblExposure.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
    tblExposure.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
    tblExposure.Size = New System.Drawing.Size(196, 100)
    tblExposure.TabIndex = 14
    '
    'chkDropDown
    '
    Me.chkDropDown.AutoSize = True
    Me.chkDropDown.Dock = System.Windows.Forms.DockStyle.Fill
    Me.chkDropDown.Location = New System.Drawing.Point(20, 23)
    Me.chkDropDown.Margin = New System.Windows.Forms.Padding(20, 1, 1, 1)
    Me.chkDropDown.Name = "chkDropDown"
    Me.chkDropDown.Size = New System.Drawing.Size(175, 20)
    Me.chkDropDown.TabIndex = 7
    Me.chkDropDown.Text = "Limit to dropdown"
    Me.ToolTip.SetToolTip(Me.chkDropDown, "When checked, the object will only appear on panel dropdowns (not on the panels t" & _
            "hemselves)")
    Me.chkDropDown.UseVisualStyleBackColor = True
    '
    'chkHidden
    '
    Me.chkHidden.AutoSize = True
    Me.chkHidden.Dock = System.Windows.Forms.DockStyle.Fill
    Me.chkHidden.Location = New System.Drawing.Point(5, 1)
    Me.chkHidden.Margin = New System.Windows.Forms.Padding(5, 1, 1, 1)
    Me.chkHidden.Name = "chkHidden"
    Me.chkHidden.Size = New System.Drawing.Size(190, 20)
    Me.chkHidden.TabIndex = 6
    Me.chkHidden.Text = "Hide object"
    Me.ToolTip.SetToolTip(Me.chkHidden, "When checked, the object will be hidden from the user at all times.")
    Me.chkHidden.UseVisualStyleBackColor = True
    '
    'lblSection
    '
    Me.lblSection.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblSection.Location = New System.Drawing.Point(5, 55)
    Me.lblSection.Margin = New System.Windows.Forms.Padding(5, 1, 1, 1)
    Me.lblSection.Name = "lblSection"
    Me.lblSection.Size = New System.Drawing.Size(190, 20)
    Me.lblSection.TabIndex = 10
    Me.lblSection.Text = "Panel Section"
    Me.lblSection.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'SliderSection
    '
    Me.SliderSection.ControlEdgeColour = System.Drawing.SystemColors.ControlText
    Me.SliderSection.ControlShadowColour = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
    Me.SliderSection.DecimalPlaces = 2
    Me.SliderSection.Dock = System.Windows.Forms.DockStyle.Fill
    Me.SliderSection.DrawControlBorder = False
    Me.SliderSection.DrawControlShadows = False
    Me.SliderSection.FormatMask = "{0}"
    Me.SliderSection.GripBottomColour = System.Drawing.SystemColors.Window
    Me.SliderSection.GripDisplay = Grasshopper.GUI.Base.GH_SliderGripDisplay.Numeric
    Me.SliderSection.GripEdgeColour = System.Drawing.SystemColors.ControlText
    Me.SliderSection.GripTopColour = System.Drawing.SystemColors.Window
    Me.SliderSection.Location = New System.Drawing.Point(0, 76)
    Me.SliderSection.Margin = New System.Windows.Forms.Padding(0)
    Me.SliderSection.Maximum = New Decimal(New Integer() {8, 0, 0, 0})
    Me.SliderSection.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
    Me.SliderSection.Name = "SliderSection"
    Me.SliderSection.Padding = New System.Windows.Forms.Padding(2)
    Me.SliderSection.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
    Me.SliderSection.RailDarkColour = System.Drawing.SystemColors.ControlDark
    Me.SliderSection.RailDisplay = Grasshopper.GUI.Base.GH_SliderRailDisplay.Simple
    Me.SliderSection.RailEmptyColour = System.Drawing.SystemColors.Control
    Me.SliderSection.RailFullColour = System.Drawing.SystemColors.Highlight
    Me.SliderSection.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
    Me.SliderSection.ShowTextInputOnDoubleClick = True
    Me.SliderSection.ShowTextInputOnKeyDown = True
    Me.SliderSection.Size = New System.Drawing.Size(196, 24)
    Me.SliderSection.TabIndex = 11
    Me.SliderSection.TextColour = System.Drawing.SystemColors.ControlText
    Me.SliderSection.TickCount = 3
    Me.SliderSection.TickDisplay = Grasshopper.GUI.Base.GH_SliderTickDisplay.Simple
    Me.SliderSection.TickFrequency = 5
    Me.SliderSection.Type = Grasshopper.GUI.Base.GH_SliderAccuracy.Integer
    Me.SliderSection.Value = New Decimal(New Integer() {2, 0, 0, 0})
    '
    'cmbSubCategory
    '
    Me.cmbSubCategory.Dock = System.Windows.Forms.DockStyle.Fill
    Me.cmbSubCategory.FormattingEnabled = True
    Me.cmbSubCategory.Location = New System.Drawing.Point(104, 120)
    Me.cmbSubCategory.Margin = New System.Windows.Forms.Padding(0)
    Me.cmbSubCategory.Name = "cmbSubCategory"
    Me.cmbSubCategory.Size = New System.Drawing.Size(196, 21)
    Me.cmbSubCategory.TabIndex = 5
    Me.cmbSubCategory.Text = "<subcategory>"
    '
    'pckIcon
    '
    Me.pckIcon.AllowDrop = True
    Me.pckIcon.BackColor = System.Drawing.SystemColors.Window
    Me.pckIcon.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.pckIcon.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pckIcon.Icon = CType(resources.GetObject("pckIcon.Icon"), System.Drawing.Bitmap)
    Me.pckIcon.Location = New System.Drawing.Point(106, 248)
    Me.pckIcon.Margin = New System.Windows.Forms.Padding(2)
    Me.pckIcon.Name = "pckIcon"
    Me.pckIcon.Size = New System.Drawing.Size(192, 37)
    Me.pckIcon.TabIndex = 16
    '
    'ToolTip
    '
    Me.ToolTip.AutoPopDelay = 32000
    Me.ToolTip.InitialDelay = 500
    Me.ToolTip.ReshowDelay = 100
    '
    'GH_UserObjectProperties
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(308, 326)
    Me.Controls.Add(tblLayout)
    Me.Controls.Add(pnlButtons)
    Me.MaximizeBox = False
    Me.MaximumSize = New System.Drawing.Size(600, 390)
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(290, 365)
    Me.Name = "GH_UserObjectProperties"
    Me.Padding = New System.Windows.Forms.Padding(3)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "User Object Properties"
    pnlButtons.ResumeLayout(False)
    tblLayout.ResumeLayout(False)
    tblLayout.PerformLayout()
    tblExposure.ResumeLayout(False)
    tblExposure.PerformLayout()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents txtName As System.Windows.Forms.TextBox
  Friend WithEvents txtDescription As System.Windows.Forms.TextBox
  Friend WithEvents txtNickName As System.Windows.Forms.TextBox
  Friend WithEvents chkHidden As System.Windows.Forms.CheckBox
  Friend WithEvents chkDropDown As System.Windows.Forms.CheckBox
  Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
  Friend WithEvents cmbCategory As System.Windows.Forms.ComboBox
  Friend WithEvents cmbSubCategory As System.Windows.Forms.ComboBox
  Friend WithEvents pckIcon As Grasshopper.GUI.GH_IconPicker
  Friend WithEvents lblSection As System.Windows.Forms.Label
  Friend WithEvents SliderSection As Grasshopper.GUI.GH_Slider

End Class
End Namespace
