Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_DocumentPreviewSettings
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
    Me.components = New System.ComponentModel.Container()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GH_DocumentPreviewSettings))
    Me.pnlButtons = New System.Windows.Forms.Panel()
    Me.btnOK = New System.Windows.Forms.Button()
    Me.btnCancel = New System.Windows.Forms.Button()
    Me.tblSettings = New System.Windows.Forms.TableLayoutPanel()
    Me.lblSelected = New System.Windows.Forms.Label()
    Me.prvNormal = New Grasshopper.GUI.GH_MaterialPreviewControl()
    Me.prvSelected = New Grasshopper.GUI.GH_MaterialPreviewControl()
    Me.lblNormal = New System.Windows.Forms.Label()
    Me.Panel1 = New System.Windows.Forms.Panel()
    Me.flwThumbs = New System.Windows.Forms.FlowLayoutPanel()
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.lblRemove = New System.Windows.Forms.Label()
    Me.lblAdd = New System.Windows.Forms.Label()
    Me.ColourPicker = New GH_ColourPicker()
    Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
    Me.pnlButtons.SuspendLayout()
    Me.tblSettings.SuspendLayout()
    Me.Panel1.SuspendLayout()
    Me.TableLayoutPanel1.SuspendLayout()
    Me.SuspendLayout()
    '
    'pnlButtons
    '
    Me.pnlButtons.Controls.Add(Me.btnOK)
    Me.pnlButtons.Controls.Add(Me.btnCancel)
    Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pnlButtons.Location = New System.Drawing.Point(6, 903)
    Me.pnlButtons.Margin = New System.Windows.Forms.Padding(3, 3, 3, 3)
    Me.pnlButtons.Name = "pnlButtons"
    Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 15, 0, 0)
    Me.pnlButtons.Size = New System.Drawing.Size(450, 32)
    Me.pnlButtons.TabIndex = 0
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(572, 15)
    Me.btnOK.Margin = New System.Windows.Forms.Padding(3, 3, 3, 3)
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
    Me.btnCancel.Location = New System.Drawing.Point(732, 15)
    Me.btnCancel.Margin = New System.Windows.Forms.Padding(3, 3, 3, 3)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(80, 24)
    Me.btnCancel.TabIndex = 0
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'tblSettings
    '
    Me.tblSettings.ColumnCount = 3
    Me.tblSettings.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 110.0!))
    Me.tblSettings.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 110.0!))
    Me.tblSettings.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblSettings.Controls.Add(Me.lblSelected, 1, 0)
    Me.tblSettings.Controls.Add(Me.prvNormal, 0, 1)
    Me.tblSettings.Controls.Add(Me.prvSelected, 1, 1)
    Me.tblSettings.Controls.Add(Me.lblNormal, 0, 0)
    Me.tblSettings.Controls.Add(Me.Panel1, 2, 1)
    Me.tblSettings.Controls.Add(Me.ColourPicker, 0, 2)
    Me.tblSettings.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tblSettings.Location = New System.Drawing.Point(6, 6)
    Me.tblSettings.Margin = New System.Windows.Forms.Padding(0, 0, 0, 0)
    Me.tblSettings.Padding = New System.Windows.Forms.Padding(0, 0, 0, 0)
    Me.tblSettings.Name = "tblSettings"
    Me.tblSettings.RowCount = 3
    Me.tblSettings.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    Me.tblSettings.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 110.0!))
    Me.tblSettings.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblSettings.Size = New System.Drawing.Size(450, 450)
    Me.tblSettings.TabIndex = 1
    '
    'lblSelected
    '
    Me.lblSelected.AutoSize = True
    Me.lblSelected.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblSelected.ForeColor = System.Drawing.SystemColors.ControlDarkDark
    Me.lblSelected.Location = New System.Drawing.Point(223, 1)
    Me.lblSelected.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
    Me.lblSelected.Name = "lblSelected"
    Me.lblSelected.Size = New System.Drawing.Size(214, 38)
    Me.lblSelected.TabIndex = 7
    Me.lblSelected.Text = "Selected"
    Me.lblSelected.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'prvNormal
    '
    Me.prvNormal.AllowDrop = True
    Me.prvNormal.BackColor = System.Drawing.Color.White
    Me.prvNormal.BackgroundImage = CType(resources.GetObject("prvNormal.BackgroundImage"), System.Drawing.Image)
    Me.prvNormal.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
    Me.prvNormal.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.prvNormal.Colour = System.Drawing.Color.DimGray
    Me.prvNormal.Dock = System.Windows.Forms.DockStyle.Left
    Me.prvNormal.Location = New System.Drawing.Point(10, 50)
    Me.prvNormal.Margin = New System.Windows.Forms.Padding(5, 5, 5, 5)
    Me.prvNormal.Name = "prvNormal"
    Me.prvNormal.Selected = False
    Me.prvNormal.SelectOnClick = True
    Me.prvNormal.Size = New System.Drawing.Size(200, 200)
    Me.prvNormal.TabIndex = 0
    '
    'prvSelected
    '
    Me.prvSelected.AllowDrop = True
    Me.prvSelected.BackColor = System.Drawing.Color.White
    Me.prvSelected.BackgroundImage = CType(resources.GetObject("prvSelected.BackgroundImage"), System.Drawing.Image)
    Me.prvSelected.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
    Me.prvSelected.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.prvSelected.Colour = System.Drawing.Color.LightSteelBlue
    Me.prvSelected.Dock = System.Windows.Forms.DockStyle.Fill
    Me.prvSelected.Location = New System.Drawing.Point(230, 50)
    Me.prvSelected.Margin = New System.Windows.Forms.Padding(5, 5, 5, 5)
    Me.prvSelected.Name = "prvSelected"
    Me.prvSelected.Selected = False
    Me.prvSelected.SelectOnClick = True
    Me.prvSelected.Size = New System.Drawing.Size(200, 200)
    Me.prvSelected.TabIndex = 5
    '
    'lblNormal
    '
    Me.lblNormal.AutoSize = True
    Me.lblNormal.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblNormal.ForeColor = System.Drawing.SystemColors.ControlDarkDark
    Me.lblNormal.Location = New System.Drawing.Point(3, 1)
    Me.lblNormal.Margin = New System.Windows.Forms.Padding(3, 1, 3, 1)
    Me.lblNormal.Name = "lblNormal"
    Me.lblNormal.Size = New System.Drawing.Size(214, 38)
    Me.lblNormal.TabIndex = 6
    Me.lblNormal.Text = "Normal"
    Me.lblNormal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'Panel1
    '
    Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.Panel1.Controls.Add(Me.flwThumbs)
    Me.Panel1.Controls.Add(Me.TableLayoutPanel1)
    Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Panel1.Location = New System.Drawing.Point(446, 46)
    Me.Panel1.Margin = New System.Windows.Forms.Padding(3, 3, 3, 3)
    Me.Panel1.Name = "Panel1"
    Me.tblSettings.SetRowSpan(Me.Panel1, 2)
    Me.Panel1.Size = New System.Drawing.Size(440, 845)
    Me.Panel1.TabIndex = 8
    '
    'flwThumbs
    '
    Me.flwThumbs.AutoScroll = True
    Me.flwThumbs.Dock = System.Windows.Forms.DockStyle.Fill
    Me.flwThumbs.Location = New System.Drawing.Point(0, 52)
    Me.flwThumbs.Margin = New System.Windows.Forms.Padding(3, 3, 3, 3)
    Me.flwThumbs.Name = "flwThumbs"
    Me.flwThumbs.Size = New System.Drawing.Size(436, 789)
    Me.flwThumbs.TabIndex = 1
    '
    'TableLayoutPanel1
    '
    Me.TableLayoutPanel1.ColumnCount = 2
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 1.0!))
    Me.TableLayoutPanel1.Controls.Add(Me.lblRemove, 1, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.lblAdd, 0, 0)
    Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Top
    Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
    Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(3, 3, 3, 3)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    Me.TableLayoutPanel1.RowCount = 1
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.Size = New System.Drawing.Size(436, 26)
    Me.TableLayoutPanel1.TabIndex = 2
    '
    'lblRemove
    '
    Me.lblRemove.AllowDrop = True
    Me.lblRemove.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblRemove.Image = My.Resources.Res_GUI.Close_Toolbar_Active_20x20
    Me.lblRemove.Location = New System.Drawing.Point(218, 0)
    Me.lblRemove.Margin = New System.Windows.Forms.Padding(0)
    Me.lblRemove.Name = "lblRemove"
    Me.lblRemove.Size = New System.Drawing.Size(218, 52)
    Me.lblRemove.TabIndex = 1
    Me.ToolTip1.SetToolTip(Me.lblRemove, "Drop a preset onto this symbol to remove it")
    '
    'lblAdd
    '
    Me.lblAdd.AllowDrop = True
    Me.lblAdd.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblAdd.Image = My.Resources.Res_GUI.Open_Toolbar_Active_20x20
    Me.lblAdd.Location = New System.Drawing.Point(0, 0)
    Me.lblAdd.Margin = New System.Windows.Forms.Padding(0)
    Me.lblAdd.Name = "lblAdd"
    Me.lblAdd.Size = New System.Drawing.Size(218, 52)
    Me.lblAdd.TabIndex = 0
    Me.ToolTip1.SetToolTip(Me.lblAdd, "Drop a Preview onto this symbol to add it as a preset")
    '
    'ColourPicker
    '
    Me.ColourPicker.AllowNumericInput = True
    Me.ColourPicker.Colour = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
    Me.tblSettings.SetColumnSpan(Me.ColourPicker, 2)
    Me.ColourPicker.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ColourPicker.Location = New System.Drawing.Point(12, 272)
    Me.ColourPicker.Margin = New System.Windows.Forms.Padding(12, 12, 12, 12)
    Me.ColourPicker.Name = "ColourPicker"
    Me.ColourPicker.Padding = New System.Windows.Forms.Padding(10, 5, 10, 10)
    Me.ColourPicker.ShowAlphaSlider = True
    Me.ColourPicker.ShowChannelSliders = True
    Me.ColourPicker.Size = New System.Drawing.Size(416, 613)
    Me.ColourPicker.TabIndex = 9
    '
    'ToolTip1
    '
    Me.ToolTip1.AutoPopDelay = 32000
    Me.ToolTip1.InitialDelay = 500
    Me.ToolTip1.ReshowDelay = 100
    '
    'GH_DocumentPreviewSettings
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(450, 500)
    Me.Controls.Add(Me.tblSettings)
    Me.Controls.Add(Me.pnlButtons)
    Me.KeyPreview = True
    Me.Margin = New System.Windows.Forms.Padding(3, 3, 3, 3)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(100, 100)
    Me.Name = "GH_DocumentPreviewSettings"
    Me.Padding = New System.Windows.Forms.Padding(3, 3, 3, 3)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Document Preview Settings"
    Me.pnlButtons.ResumeLayout(False)
    Me.tblSettings.ResumeLayout(False)
    Me.tblSettings.PerformLayout()
    Me.Panel1.ResumeLayout(False)
    Me.TableLayoutPanel1.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents pnlButtons As System.Windows.Forms.Panel
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents tblSettings As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents prvNormal As Grasshopper.GUI.GH_MaterialPreviewControl
  Friend WithEvents prvSelected As Grasshopper.GUI.GH_MaterialPreviewControl
  Friend WithEvents lblNormal As System.Windows.Forms.Label
  Friend WithEvents lblSelected As System.Windows.Forms.Label
  Friend WithEvents flwThumbs As System.Windows.Forms.FlowLayoutPanel
  Friend WithEvents Panel1 As System.Windows.Forms.Panel
  Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
  Friend WithEvents lblAdd As System.Windows.Forms.Label
  Friend WithEvents lblRemove As System.Windows.Forms.Label
  Friend WithEvents ColourPicker As GH_ColourPicker
End Class
End Namespace
