Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_AssemblyInfoDialog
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
        Dim ListViewGroup1 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("Parameters", System.Windows.Forms.HorizontalAlignment.Center)
        Dim ListViewGroup2 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("Components", System.Windows.Forms.HorizontalAlignment.Center)
        Dim ListViewGroup3 As System.Windows.Forms.ListViewGroup = New System.Windows.Forms.ListViewGroup("Other", System.Windows.Forms.HorizontalAlignment.Center)
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.btnClose = New System.Windows.Forms.Button()
        Me.tblInfo = New System.Windows.Forms.TableLayoutPanel()
        Me.lblLicense = New System.Windows.Forms.Label()
        Me.lblDescription = New System.Windows.Forms.Label()
        Me.lblVersion = New System.Windows.Forms.Label()
        Me.lblName = New System.Windows.Forms.Label()
        Me.lstComponents = New System.Windows.Forms.ListView()
        Me.imgComponents = New System.Windows.Forms.ImageList(Me.components)
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.lblLoadMechanism = New System.Windows.Forms.Label()
        Me.pnlLoadOverride = New Grasshopper.GUI.GH_DoubleBufferedPanel()
        Me.lblIcon = New Grasshopper.GUI.GH_Label()
        Me.grpAssembly = New System.Windows.Forms.GroupBox()
        Me.grpAuthor = New System.Windows.Forms.GroupBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.lblAuthorName = New System.Windows.Forms.Label()
        Me.txtAuthorContact = New System.Windows.Forms.TextBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Tooltip = New Grasshopper.GUI.GH_TooltipComponent()
        Me.pnlButtons.SuspendLayout()
        Me.tblInfo.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.grpAssembly.SuspendLayout()
        Me.grpAuthor.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnClose)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(2, 477)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.pnlButtons.Size = New System.Drawing.Size(330, 32)
        Me.pnlButtons.TabIndex = 0
        '
        'btnClose
        '
        Me.btnClose.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnClose.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnClose.Location = New System.Drawing.Point(250, 8)
        Me.btnClose.Name = "btnClose"
        Me.btnClose.Size = New System.Drawing.Size(80, 24)
        Me.btnClose.TabIndex = 0
        Me.btnClose.Text = "OK"
        Me.btnClose.UseVisualStyleBackColor = True
        '
        'tblInfo
        '
        Me.tblInfo.ColumnCount = 3
        Me.tblInfo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.tblInfo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblInfo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
        Me.tblInfo.Controls.Add(Me.lblLicense, 0, 1)
        Me.tblInfo.Controls.Add(Me.lblDescription, 0, 2)
        Me.tblInfo.Controls.Add(Me.lblVersion, 2, 0)
        Me.tblInfo.Controls.Add(Me.lblName, 1, 0)
        Me.tblInfo.Controls.Add(Me.lstComponents, 0, 4)
        Me.tblInfo.Controls.Add(Me.Panel2, 0, 3)
        Me.tblInfo.Controls.Add(Me.lblIcon, 0, 0)
        Me.tblInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblInfo.Location = New System.Drawing.Point(5, 18)
        Me.tblInfo.Name = "tblInfo"
        Me.tblInfo.RowCount = 5
        Me.tblInfo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 26.0!))
        Me.tblInfo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.tblInfo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50.0!))
        Me.tblInfo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tblInfo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblInfo.Size = New System.Drawing.Size(320, 318)
        Me.tblInfo.TabIndex = 1
        '
        'lblLicense
        '
        Me.tblInfo.SetColumnSpan(Me.lblLicense, 3)
        Me.lblLicense.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLicense.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblLicense.Location = New System.Drawing.Point(3, 26)
        Me.lblLicense.Name = "lblLicense"
        Me.lblLicense.Size = New System.Drawing.Size(314, 16)
        Me.lblLicense.TabIndex = 4
        Me.lblLicense.Text = "<license>"
        Me.lblLicense.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblLicense.UseMnemonic = False
        '
        'lblDescription
        '
        Me.tblInfo.SetColumnSpan(Me.lblDescription, 3)
        Me.lblDescription.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDescription.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDescription.Location = New System.Drawing.Point(3, 42)
        Me.lblDescription.Name = "lblDescription"
        Me.lblDescription.Size = New System.Drawing.Size(314, 50)
        Me.lblDescription.TabIndex = 3
        Me.lblDescription.Text = "<description>"
        Me.lblDescription.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblDescription.UseMnemonic = False
        '
        'lblVersion
        '
        Me.lblVersion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblVersion.Location = New System.Drawing.Point(223, 0)
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(94, 26)
        Me.lblVersion.TabIndex = 2
        Me.lblVersion.Text = "<version>"
        Me.lblVersion.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblVersion.UseMnemonic = False
        '
        'lblName
        '
        Me.lblName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblName.Location = New System.Drawing.Point(31, 0)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(186, 26)
        Me.lblName.TabIndex = 0
        Me.lblName.Text = "<name>"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblName.UseMnemonic = False
        '
        'lstComponents
        '
        Me.tblInfo.SetColumnSpan(Me.lstComponents, 3)
        Me.lstComponents.Dock = System.Windows.Forms.DockStyle.Fill
        ListViewGroup1.Header = "Parameters"
        ListViewGroup1.HeaderAlignment = System.Windows.Forms.HorizontalAlignment.Center
        ListViewGroup1.Name = "ParameterGroup"
        ListViewGroup2.Header = "Components"
        ListViewGroup2.HeaderAlignment = System.Windows.Forms.HorizontalAlignment.Center
        ListViewGroup2.Name = "ComponentGroup"
        ListViewGroup3.Header = "Other"
        ListViewGroup3.HeaderAlignment = System.Windows.Forms.HorizontalAlignment.Center
        ListViewGroup3.Name = "OtherGroup"
        Me.lstComponents.Groups.AddRange(New System.Windows.Forms.ListViewGroup() {ListViewGroup1, ListViewGroup2, ListViewGroup3})
        Me.lstComponents.LargeImageList = Me.imgComponents
        Me.lstComponents.Location = New System.Drawing.Point(0, 116)
        Me.lstComponents.Margin = New System.Windows.Forms.Padding(0)
        Me.lstComponents.MultiSelect = False
        Me.lstComponents.Name = "lstComponents"
        Me.lstComponents.ShowItemToolTips = True
        Me.lstComponents.Size = New System.Drawing.Size(320, 202)
        Me.lstComponents.TabIndex = 5
        Me.lstComponents.TileSize = New System.Drawing.Size(115, 30)
        Me.lstComponents.UseCompatibleStateImageBehavior = False
        '
        'imgComponents
        '
        Me.imgComponents.ColorDepth = System.Windows.Forms.ColorDepth.Depth32Bit
        Me.imgComponents.ImageSize = New System.Drawing.Size(24, 24)
        Me.imgComponents.TransparentColor = System.Drawing.Color.Transparent
        '
        'Panel2
        '
        Me.tblInfo.SetColumnSpan(Me.Panel2, 3)
        Me.Panel2.Controls.Add(Me.lblLoadMechanism)
        Me.Panel2.Controls.Add(Me.pnlLoadOverride)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 92)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(320, 24)
        Me.Panel2.TabIndex = 7
        '
        'lblLoadMechanism
        '
        Me.lblLoadMechanism.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLoadMechanism.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblLoadMechanism.ForeColor = System.Drawing.SystemColors.ControlDark
        Me.lblLoadMechanism.Location = New System.Drawing.Point(0, 0)
        Me.lblLoadMechanism.Name = "lblLoadMechanism"
        Me.lblLoadMechanism.Size = New System.Drawing.Size(296, 24)
        Me.lblLoadMechanism.TabIndex = 6
        Me.lblLoadMechanism.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pnlLoadOverride
        '
        Me.pnlLoadOverride.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.pnlLoadOverride.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlLoadOverride.Location = New System.Drawing.Point(296, 0)
        Me.pnlLoadOverride.Name = "pnlLoadOverride"
        Me.pnlLoadOverride.Size = New System.Drawing.Size(24, 24)
        Me.pnlLoadOverride.TabIndex = 7
        '
        'lblIcon
        '
        Me.lblIcon.AutoSize = True
        Me.lblIcon.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblIcon.Image = Nothing
        Me.lblIcon.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblIcon.Location = New System.Drawing.Point(0, 0)
        Me.lblIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.lblIcon.Name = "lblIcon"
        Me.lblIcon.Size = New System.Drawing.Size(28, 26)
        Me.lblIcon.TabIndex = 8
        Me.lblIcon.Text = Nothing
        Me.lblIcon.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'grpAssembly
        '
        Me.grpAssembly.Controls.Add(Me.tblInfo)
        Me.grpAssembly.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpAssembly.Location = New System.Drawing.Point(2, 2)
        Me.grpAssembly.Name = "grpAssembly"
        Me.grpAssembly.Padding = New System.Windows.Forms.Padding(5, 5, 5, 5)
        Me.grpAssembly.Size = New System.Drawing.Size(330, 341)
        Me.grpAssembly.TabIndex = 1
        Me.grpAssembly.TabStop = False
        Me.grpAssembly.Text = "Library"
        '
        'grpAuthor
        '
        Me.grpAuthor.Controls.Add(Me.TableLayoutPanel1)
        Me.grpAuthor.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.grpAuthor.Location = New System.Drawing.Point(2, 359)
        Me.grpAuthor.Name = "grpAuthor"
        Me.grpAuthor.Padding = New System.Windows.Forms.Padding(5, 5, 5, 5)
        Me.grpAuthor.Size = New System.Drawing.Size(330, 118)
        Me.grpAuthor.TabIndex = 2
        Me.grpAuthor.TabStop = False
        Me.grpAuthor.Text = "Author"
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 309.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.lblAuthorName, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.txtAuthorContact, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(5, 18)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 2
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(320, 95)
        Me.TableLayoutPanel1.TabIndex = 1
        '
        'lblAuthorName
        '
        Me.lblAuthorName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblAuthorName.Location = New System.Drawing.Point(3, 0)
        Me.lblAuthorName.Name = "lblAuthorName"
        Me.lblAuthorName.Size = New System.Drawing.Size(314, 28)
        Me.lblAuthorName.TabIndex = 0
        Me.lblAuthorName.Text = "<name>"
        Me.lblAuthorName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblAuthorName.UseMnemonic = False
        '
        'txtAuthorContact
        '
        Me.txtAuthorContact.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtAuthorContact.Location = New System.Drawing.Point(0, 28)
        Me.txtAuthorContact.Margin = New System.Windows.Forms.Padding(0)
        Me.txtAuthorContact.Multiline = True
        Me.txtAuthorContact.Name = "txtAuthorContact"
        Me.txtAuthorContact.ReadOnly = True
        Me.txtAuthorContact.Size = New System.Drawing.Size(320, 67)
        Me.txtAuthorContact.TabIndex = 1
        Me.txtAuthorContact.Text = "<contact>"
        '
        'Panel1
        '
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(2, 343)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(330, 16)
        Me.Panel1.TabIndex = 3
        '
        'Tooltip
        '
        Me.Tooltip.Tag = Nothing
        Me.Tooltip.Target = Me.pnlLoadOverride
        '
        'GH_AssemblyInfoDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(334, 511)
        Me.Controls.Add(Me.grpAssembly)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.grpAuthor)
        Me.Controls.Add(Me.pnlButtons)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(275, 335)
        Me.Name = "GH_AssemblyInfoDialog"
        Me.Padding = New System.Windows.Forms.Padding(2, 2, 2, 2)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "GHA Information"
        Me.pnlButtons.ResumeLayout(False)
        Me.tblInfo.ResumeLayout(False)
        Me.tblInfo.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.grpAssembly.ResumeLayout(False)
        Me.grpAuthor.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.TableLayoutPanel1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnClose As System.Windows.Forms.Button
    Friend WithEvents tblInfo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents grpAssembly As System.Windows.Forms.GroupBox
    Friend WithEvents lblVersion As System.Windows.Forms.Label
    Friend WithEvents lblDescription As System.Windows.Forms.Label
    Friend WithEvents grpAuthor As System.Windows.Forms.GroupBox
    Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblAuthorName As System.Windows.Forms.Label
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents txtAuthorContact As System.Windows.Forms.TextBox
    Friend WithEvents lblLicense As System.Windows.Forms.Label
    Friend WithEvents lstComponents As System.Windows.Forms.ListView
    Friend WithEvents imgComponents As System.Windows.Forms.ImageList
    Friend WithEvents lblLoadMechanism As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents pnlLoadOverride As Grasshopper.GUI.GH_DoubleBufferedPanel
    Friend WithEvents Tooltip As Grasshopper.GUI.GH_TooltipComponent
    Friend WithEvents lblIcon As Grasshopper.GUI.GH_Label
End Class
End Namespace
