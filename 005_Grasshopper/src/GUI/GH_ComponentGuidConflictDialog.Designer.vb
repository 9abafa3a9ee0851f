Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_ComponentGuidConflictDialog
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GH_ComponentGuidConflictDialog))
        Me.lblLoadedNameTag = New System.Windows.Forms.Label()
        Me.lblLoadedTypeTag = New System.Windows.Forms.Label()
        Me.lblLoadedAssemblyTag = New System.Windows.Forms.Label()
        Me.lblLoadedVersionTag = New System.Windows.Forms.Label()
        Me.lblConflictingVersionTag = New System.Windows.Forms.Label()
        Me.lblConflictingAssemblyTag = New System.Windows.Forms.Label()
        Me.lblConflictingTypeTag = New System.Windows.Forms.Label()
        Me.lblConflictingNameTag = New System.Windows.Forms.Label()
        Me.tabButtons = New System.Windows.Forms.TableLayoutPanel()
        Me.btnSkipAll = New System.Windows.Forms.Button()
        Me.btnReplaceAll = New System.Windows.Forms.Button()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlMessage = New System.Windows.Forms.Panel()
        Me.lblConflictInfo = New System.Windows.Forms.Label()
        Me.lblIcon = New System.Windows.Forms.Label()
        Me.grpNewInfo = New System.Windows.Forms.GroupBox()
        Me.tabConflictingData = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.lblConflictingName = New System.Windows.Forms.Label()
        Me.lblConflictingIcon = New System.Windows.Forms.Label()
        Me.lblConflictingVersion = New System.Windows.Forms.Label()
        Me.lblConflictingAssembly = New System.Windows.Forms.Label()
        Me.lblConflictingType = New System.Windows.Forms.Label()
        Me.grpLoadedInfo = New System.Windows.Forms.GroupBox()
        Me.tabLoadedData = New System.Windows.Forms.TableLayoutPanel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.lblLoadedName = New System.Windows.Forms.Label()
        Me.lblLoadedIcon = New System.Windows.Forms.Label()
        Me.lblLoadedVersion = New System.Windows.Forms.Label()
        Me.lblLoadedAssembly = New System.Windows.Forms.Label()
        Me.lblLoadedType = New System.Windows.Forms.Label()
        Me.tabButtons.SuspendLayout()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.pnlMessage.SuspendLayout()
        Me.grpNewInfo.SuspendLayout()
        Me.tabConflictingData.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.grpLoadedInfo.SuspendLayout()
        Me.tabLoadedData.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblLoadedNameTag
        '
        Me.lblLoadedNameTag.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLoadedNameTag.Location = New System.Drawing.Point(0, 0)
        Me.lblLoadedNameTag.Margin = New System.Windows.Forms.Padding(0)
        Me.lblLoadedNameTag.Name = "lblLoadedNameTag"
        Me.lblLoadedNameTag.Size = New System.Drawing.Size(80, 24)
        Me.lblLoadedNameTag.TabIndex = 0
        Me.lblLoadedNameTag.Text = "Name:"
        Me.lblLoadedNameTag.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLoadedTypeTag
        '
        Me.lblLoadedTypeTag.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLoadedTypeTag.Location = New System.Drawing.Point(0, 24)
        Me.lblLoadedTypeTag.Margin = New System.Windows.Forms.Padding(0)
        Me.lblLoadedTypeTag.Name = "lblLoadedTypeTag"
        Me.lblLoadedTypeTag.Size = New System.Drawing.Size(80, 25)
        Me.lblLoadedTypeTag.TabIndex = 2
        Me.lblLoadedTypeTag.Text = "Type:"
        Me.lblLoadedTypeTag.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLoadedAssemblyTag
        '
        Me.lblLoadedAssemblyTag.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLoadedAssemblyTag.Location = New System.Drawing.Point(0, 49)
        Me.lblLoadedAssemblyTag.Margin = New System.Windows.Forms.Padding(0)
        Me.lblLoadedAssemblyTag.Name = "lblLoadedAssemblyTag"
        Me.lblLoadedAssemblyTag.Size = New System.Drawing.Size(80, 25)
        Me.lblLoadedAssemblyTag.TabIndex = 4
        Me.lblLoadedAssemblyTag.Text = "Assembly:"
        Me.lblLoadedAssemblyTag.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLoadedVersionTag
        '
        Me.lblLoadedVersionTag.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLoadedVersionTag.Location = New System.Drawing.Point(0, 74)
        Me.lblLoadedVersionTag.Margin = New System.Windows.Forms.Padding(0)
        Me.lblLoadedVersionTag.Name = "lblLoadedVersionTag"
        Me.lblLoadedVersionTag.Size = New System.Drawing.Size(80, 26)
        Me.lblLoadedVersionTag.TabIndex = 6
        Me.lblLoadedVersionTag.Text = "Version:"
        Me.lblLoadedVersionTag.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblConflictingVersionTag
        '
        Me.lblConflictingVersionTag.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblConflictingVersionTag.Location = New System.Drawing.Point(0, 74)
        Me.lblConflictingVersionTag.Margin = New System.Windows.Forms.Padding(0)
        Me.lblConflictingVersionTag.Name = "lblConflictingVersionTag"
        Me.lblConflictingVersionTag.Size = New System.Drawing.Size(80, 26)
        Me.lblConflictingVersionTag.TabIndex = 6
        Me.lblConflictingVersionTag.Text = "Version:"
        Me.lblConflictingVersionTag.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblConflictingAssemblyTag
        '
        Me.lblConflictingAssemblyTag.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblConflictingAssemblyTag.Location = New System.Drawing.Point(0, 49)
        Me.lblConflictingAssemblyTag.Margin = New System.Windows.Forms.Padding(0)
        Me.lblConflictingAssemblyTag.Name = "lblConflictingAssemblyTag"
        Me.lblConflictingAssemblyTag.Size = New System.Drawing.Size(80, 25)
        Me.lblConflictingAssemblyTag.TabIndex = 4
        Me.lblConflictingAssemblyTag.Text = "Assembly:"
        Me.lblConflictingAssemblyTag.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblConflictingTypeTag
        '
        Me.lblConflictingTypeTag.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblConflictingTypeTag.Location = New System.Drawing.Point(0, 24)
        Me.lblConflictingTypeTag.Margin = New System.Windows.Forms.Padding(0)
        Me.lblConflictingTypeTag.Name = "lblConflictingTypeTag"
        Me.lblConflictingTypeTag.Size = New System.Drawing.Size(80, 25)
        Me.lblConflictingTypeTag.TabIndex = 2
        Me.lblConflictingTypeTag.Text = "Type:"
        Me.lblConflictingTypeTag.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblConflictingNameTag
        '
        Me.lblConflictingNameTag.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblConflictingNameTag.Location = New System.Drawing.Point(0, 0)
        Me.lblConflictingNameTag.Margin = New System.Windows.Forms.Padding(0)
        Me.lblConflictingNameTag.Name = "lblConflictingNameTag"
        Me.lblConflictingNameTag.Size = New System.Drawing.Size(80, 24)
        Me.lblConflictingNameTag.TabIndex = 0
        Me.lblConflictingNameTag.Text = "Name:"
        Me.lblConflictingNameTag.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tabButtons
        '
        Me.tabButtons.ColumnCount = 5
        Me.tabButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tabButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tabButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.tabButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tabButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.tabButtons.Controls.Add(Me.btnSkipAll, 4, 0)
        Me.tabButtons.Controls.Add(Me.btnReplaceAll, 0, 0)
        Me.tabButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.tabButtons.Location = New System.Drawing.Point(5, 390)
        Me.tabButtons.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.tabButtons.Name = "tabButtons"
        Me.tabButtons.RowCount = 1
        Me.tabButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tabButtons.Size = New System.Drawing.Size(556, 32)
        Me.tabButtons.TabIndex = 1
        '
        'btnSkipAll
        '
        Me.btnSkipAll.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnSkipAll.Location = New System.Drawing.Point(432, 8)
        Me.btnSkipAll.Margin = New System.Windows.Forms.Padding(5, 8, 0, 0)
        Me.btnSkipAll.Name = "btnSkipAll"
        Me.btnSkipAll.Size = New System.Drawing.Size(124, 24)
        Me.btnSkipAll.TabIndex = 3
        Me.btnSkipAll.Text = "Skip All"
        Me.btnSkipAll.UseVisualStyleBackColor = True
        '
        'btnReplaceAll
        '
        Me.btnReplaceAll.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnReplaceAll.Location = New System.Drawing.Point(5, 8)
        Me.btnReplaceAll.Margin = New System.Windows.Forms.Padding(5, 8, 0, 0)
        Me.btnReplaceAll.Name = "btnReplaceAll"
        Me.btnReplaceAll.Size = New System.Drawing.Size(124, 24)
        Me.btnReplaceAll.TabIndex = 1
        Me.btnReplaceAll.Text = "Replace All"
        Me.btnReplaceAll.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 1
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.pnlMessage, 0, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.grpNewInfo, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.grpLoadedInfo, 0, 1)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(5, 5)
        Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 3
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 117.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(556, 385)
        Me.TableLayoutPanel1.TabIndex = 2
        '
        'pnlMessage
        '
        Me.pnlMessage.Controls.Add(Me.lblConflictInfo)
        Me.pnlMessage.Controls.Add(Me.lblIcon)
        Me.pnlMessage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlMessage.Location = New System.Drawing.Point(0, 0)
        Me.pnlMessage.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlMessage.Name = "pnlMessage"
        Me.pnlMessage.Size = New System.Drawing.Size(556, 117)
        Me.pnlMessage.TabIndex = 3
        '
        'lblConflictInfo
        '
        Me.lblConflictInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblConflictInfo.Location = New System.Drawing.Point(50, 0)
        Me.lblConflictInfo.Margin = New System.Windows.Forms.Padding(0)
        Me.lblConflictInfo.Name = "lblConflictInfo"
        Me.lblConflictInfo.Size = New System.Drawing.Size(506, 117)
        Me.lblConflictInfo.TabIndex = 3
        Me.lblConflictInfo.Text = resources.GetString("lblConflictInfo.Text")
        '
        'lblIcon
        '
        Me.lblIcon.Dock = System.Windows.Forms.DockStyle.Left
        Me.lblIcon.Image = My.Resources.Res_SignalIcons.Error_40x40
        Me.lblIcon.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.lblIcon.Location = New System.Drawing.Point(0, 0)
        Me.lblIcon.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblIcon.Name = "lblIcon"
        Me.lblIcon.Size = New System.Drawing.Size(50, 117)
        Me.lblIcon.TabIndex = 4
        '
        'grpNewInfo
        '
        Me.grpNewInfo.Controls.Add(Me.tabConflictingData)
        Me.grpNewInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpNewInfo.Location = New System.Drawing.Point(0, 256)
        Me.grpNewInfo.Margin = New System.Windows.Forms.Padding(0, 5, 0, 10)
        Me.grpNewInfo.Name = "grpNewInfo"
        Me.grpNewInfo.Padding = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.grpNewInfo.Size = New System.Drawing.Size(556, 119)
        Me.grpNewInfo.TabIndex = 1
        Me.grpNewInfo.TabStop = False
        Me.grpNewInfo.Text = "Conflicting Component"
        '
        'tabConflictingData
        '
        Me.tabConflictingData.ColumnCount = 2
        Me.tabConflictingData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.tabConflictingData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tabConflictingData.Controls.Add(Me.Panel2, 1, 0)
        Me.tabConflictingData.Controls.Add(Me.lblConflictingVersion, 1, 3)
        Me.tabConflictingData.Controls.Add(Me.lblConflictingVersionTag, 0, 3)
        Me.tabConflictingData.Controls.Add(Me.lblConflictingAssembly, 1, 2)
        Me.tabConflictingData.Controls.Add(Me.lblConflictingAssemblyTag, 0, 2)
        Me.tabConflictingData.Controls.Add(Me.lblConflictingType, 1, 1)
        Me.tabConflictingData.Controls.Add(Me.lblConflictingTypeTag, 0, 1)
        Me.tabConflictingData.Controls.Add(Me.lblConflictingNameTag, 0, 0)
        Me.tabConflictingData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabConflictingData.Location = New System.Drawing.Point(2, 16)
        Me.tabConflictingData.Margin = New System.Windows.Forms.Padding(0)
        Me.tabConflictingData.Name = "tabConflictingData"
        Me.tabConflictingData.RowCount = 4
        Me.tabConflictingData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabConflictingData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tabConflictingData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tabConflictingData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tabConflictingData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tabConflictingData.Size = New System.Drawing.Size(552, 100)
        Me.tabConflictingData.TabIndex = 1
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.lblConflictingName)
        Me.Panel2.Controls.Add(Me.lblConflictingIcon)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(80, 0)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(472, 24)
        Me.Panel2.TabIndex = 8
        '
        'lblConflictingName
        '
        Me.lblConflictingName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblConflictingName.Location = New System.Drawing.Point(0, 0)
        Me.lblConflictingName.Margin = New System.Windows.Forms.Padding(0)
        Me.lblConflictingName.Name = "lblConflictingName"
        Me.lblConflictingName.Size = New System.Drawing.Size(448, 24)
        Me.lblConflictingName.TabIndex = 1
        Me.lblConflictingName.Text = "<Name>"
        Me.lblConflictingName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblConflictingIcon
        '
        Me.lblConflictingIcon.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblConflictingIcon.Location = New System.Drawing.Point(448, 0)
        Me.lblConflictingIcon.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblConflictingIcon.Name = "lblConflictingIcon"
        Me.lblConflictingIcon.Size = New System.Drawing.Size(24, 24)
        Me.lblConflictingIcon.TabIndex = 2
        '
        'lblConflictingVersion
        '
        Me.lblConflictingVersion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblConflictingVersion.Location = New System.Drawing.Point(80, 74)
        Me.lblConflictingVersion.Margin = New System.Windows.Forms.Padding(0)
        Me.lblConflictingVersion.Name = "lblConflictingVersion"
        Me.lblConflictingVersion.Size = New System.Drawing.Size(472, 26)
        Me.lblConflictingVersion.TabIndex = 7
        Me.lblConflictingVersion.Text = "<Version>"
        Me.lblConflictingVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblConflictingAssembly
        '
        Me.lblConflictingAssembly.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblConflictingAssembly.Location = New System.Drawing.Point(80, 49)
        Me.lblConflictingAssembly.Margin = New System.Windows.Forms.Padding(0)
        Me.lblConflictingAssembly.Name = "lblConflictingAssembly"
        Me.lblConflictingAssembly.Size = New System.Drawing.Size(472, 25)
        Me.lblConflictingAssembly.TabIndex = 5
        Me.lblConflictingAssembly.Text = "<Assembly>"
        Me.lblConflictingAssembly.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblConflictingType
        '
        Me.lblConflictingType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblConflictingType.Location = New System.Drawing.Point(80, 24)
        Me.lblConflictingType.Margin = New System.Windows.Forms.Padding(0)
        Me.lblConflictingType.Name = "lblConflictingType"
        Me.lblConflictingType.Size = New System.Drawing.Size(472, 25)
        Me.lblConflictingType.TabIndex = 3
        Me.lblConflictingType.Text = "<Type>"
        Me.lblConflictingType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'grpLoadedInfo
        '
        Me.grpLoadedInfo.Controls.Add(Me.tabLoadedData)
        Me.grpLoadedInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.grpLoadedInfo.Location = New System.Drawing.Point(0, 127)
        Me.grpLoadedInfo.Margin = New System.Windows.Forms.Padding(0, 10, 0, 5)
        Me.grpLoadedInfo.Name = "grpLoadedInfo"
        Me.grpLoadedInfo.Padding = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.grpLoadedInfo.Size = New System.Drawing.Size(556, 119)
        Me.grpLoadedInfo.TabIndex = 0
        Me.grpLoadedInfo.TabStop = False
        Me.grpLoadedInfo.Text = "Loaded Component"
        '
        'tabLoadedData
        '
        Me.tabLoadedData.ColumnCount = 2
        Me.tabLoadedData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.tabLoadedData.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tabLoadedData.Controls.Add(Me.Panel1, 1, 0)
        Me.tabLoadedData.Controls.Add(Me.lblLoadedVersion, 1, 3)
        Me.tabLoadedData.Controls.Add(Me.lblLoadedVersionTag, 0, 3)
        Me.tabLoadedData.Controls.Add(Me.lblLoadedAssembly, 1, 2)
        Me.tabLoadedData.Controls.Add(Me.lblLoadedAssemblyTag, 0, 2)
        Me.tabLoadedData.Controls.Add(Me.lblLoadedType, 1, 1)
        Me.tabLoadedData.Controls.Add(Me.lblLoadedTypeTag, 0, 1)
        Me.tabLoadedData.Controls.Add(Me.lblLoadedNameTag, 0, 0)
        Me.tabLoadedData.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabLoadedData.Location = New System.Drawing.Point(2, 16)
        Me.tabLoadedData.Margin = New System.Windows.Forms.Padding(0)
        Me.tabLoadedData.Name = "tabLoadedData"
        Me.tabLoadedData.RowCount = 4
        Me.tabLoadedData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tabLoadedData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tabLoadedData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tabLoadedData.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tabLoadedData.Size = New System.Drawing.Size(552, 100)
        Me.tabLoadedData.TabIndex = 0
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.lblLoadedName)
        Me.Panel1.Controls.Add(Me.lblLoadedIcon)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(80, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(472, 24)
        Me.Panel1.TabIndex = 3
        '
        'lblLoadedName
        '
        Me.lblLoadedName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLoadedName.Location = New System.Drawing.Point(0, 0)
        Me.lblLoadedName.Margin = New System.Windows.Forms.Padding(0)
        Me.lblLoadedName.Name = "lblLoadedName"
        Me.lblLoadedName.Size = New System.Drawing.Size(448, 24)
        Me.lblLoadedName.TabIndex = 1
        Me.lblLoadedName.Text = "<Name>"
        Me.lblLoadedName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLoadedIcon
        '
        Me.lblLoadedIcon.Dock = System.Windows.Forms.DockStyle.Right
        Me.lblLoadedIcon.Location = New System.Drawing.Point(448, 0)
        Me.lblLoadedIcon.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me.lblLoadedIcon.Name = "lblLoadedIcon"
        Me.lblLoadedIcon.Size = New System.Drawing.Size(24, 24)
        Me.lblLoadedIcon.TabIndex = 2
        '
        'lblLoadedVersion
        '
        Me.lblLoadedVersion.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLoadedVersion.Location = New System.Drawing.Point(80, 74)
        Me.lblLoadedVersion.Margin = New System.Windows.Forms.Padding(0)
        Me.lblLoadedVersion.Name = "lblLoadedVersion"
        Me.lblLoadedVersion.Size = New System.Drawing.Size(472, 26)
        Me.lblLoadedVersion.TabIndex = 7
        Me.lblLoadedVersion.Text = "<Version>"
        Me.lblLoadedVersion.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLoadedAssembly
        '
        Me.lblLoadedAssembly.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLoadedAssembly.Location = New System.Drawing.Point(80, 49)
        Me.lblLoadedAssembly.Margin = New System.Windows.Forms.Padding(0)
        Me.lblLoadedAssembly.Name = "lblLoadedAssembly"
        Me.lblLoadedAssembly.Size = New System.Drawing.Size(472, 25)
        Me.lblLoadedAssembly.TabIndex = 5
        Me.lblLoadedAssembly.Text = "<Assembly>"
        Me.lblLoadedAssembly.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblLoadedType
        '
        Me.lblLoadedType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblLoadedType.Location = New System.Drawing.Point(80, 24)
        Me.lblLoadedType.Margin = New System.Windows.Forms.Padding(0)
        Me.lblLoadedType.Name = "lblLoadedType"
        Me.lblLoadedType.Size = New System.Drawing.Size(472, 25)
        Me.lblLoadedType.TabIndex = 3
        Me.lblLoadedType.Text = "<Type>"
        Me.lblLoadedType.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GH_ComponentGuidConflictDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(566, 427)
        Me.ControlBox = False
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Controls.Add(Me.tabButtons)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Margin = New System.Windows.Forms.Padding(2, 3, 2, 3)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(440, 400)
        Me.Name = "GH_ComponentGuidConflictDialog"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Component ID conflict"
        Me.TopMost = True
        Me.tabButtons.ResumeLayout(False)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.pnlMessage.ResumeLayout(False)
        Me.grpNewInfo.ResumeLayout(False)
        Me.tabConflictingData.ResumeLayout(False)
        Me.Panel2.ResumeLayout(False)
        Me.grpLoadedInfo.ResumeLayout(False)
        Me.tabLoadedData.ResumeLayout(False)
        Me.Panel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tabButtons As TableLayoutPanel
    Friend WithEvents btnSkipAll As Button
    Friend WithEvents btnReplaceAll As Button
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents grpLoadedInfo As GroupBox
    Friend WithEvents grpNewInfo As GroupBox
    Friend WithEvents tabLoadedData As TableLayoutPanel
    Friend WithEvents lblLoadedName As Label
    Friend WithEvents lblLoadedType As Label
    Friend WithEvents lblLoadedAssembly As Label
    Friend WithEvents lblLoadedVersion As Label
    Friend WithEvents tabConflictingData As TableLayoutPanel
    Friend WithEvents lblConflictingVersion As Label
    Friend WithEvents lblConflictingAssembly As Label
    Friend WithEvents lblConflictingType As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents lblLoadedIcon As Label
    Friend WithEvents Panel2 As Panel
    Friend WithEvents lblConflictingName As Label
    Friend WithEvents lblConflictingIcon As Label
    Friend WithEvents lblConflictInfo As Label
    Friend WithEvents lblLoadedNameTag As Label
    Friend WithEvents lblLoadedTypeTag As Label
    Friend WithEvents lblLoadedAssemblyTag As Label
    Friend WithEvents lblLoadedVersionTag As Label
    Friend WithEvents lblConflictingVersionTag As Label
    Friend WithEvents lblConflictingAssemblyTag As Label
    Friend WithEvents lblConflictingTypeTag As Label
    Friend WithEvents lblConflictingNameTag As Label
    Friend WithEvents pnlMessage As Panel
    Friend WithEvents lblIcon As Label
End Class
End Namespace
