Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_RibbonSettingsFrontEnd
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
        Me.checkShowAll = New System.Windows.Forms.CheckBox()
        Me.checkShowSeparators = New System.Windows.Forms.CheckBox()
        Me.checkShowRibbon = New System.Windows.Forms.CheckBox()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.CheckShowIcons = New System.Windows.Forms.CheckBox()
        Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
        Me.IconIconPanel = New Grasshopper.GUI.GH_Label()
        Me.ShowAllIconPanel = New Grasshopper.GUI.GH_Label()
        Me.SeparatorIconPanel = New Grasshopper.GUI.GH_Label()
        Me.RibbonIconPanel = New Grasshopper.GUI.GH_Label()
        Me.TableLayoutPanel1.SuspendLayout()
        Me.SuspendLayout()
        '
        'checkShowAll
        '
        Me.checkShowAll.Dock = System.Windows.Forms.DockStyle.Fill
        Me.checkShowAll.Location = New System.Drawing.Point(33, 84)
        Me.checkShowAll.Margin = New System.Windows.Forms.Padding(5, 0, 1, 0)
        Me.checkShowAll.Name = "checkShowAll"
        Me.checkShowAll.Size = New System.Drawing.Size(180, 28)
        Me.checkShowAll.TabIndex = 0
        Me.checkShowAll.Text = "Show obscure components"
        Me.ToolTip.SetToolTip(Me.checkShowAll, "Show obscure components on the top level panels")
        Me.checkShowAll.UseVisualStyleBackColor = True
        '
        'checkShowSeparators
        '
        Me.checkShowSeparators.Dock = System.Windows.Forms.DockStyle.Fill
        Me.checkShowSeparators.Location = New System.Drawing.Point(33, 56)
        Me.checkShowSeparators.Margin = New System.Windows.Forms.Padding(5, 0, 1, 0)
        Me.checkShowSeparators.Name = "checkShowSeparators"
        Me.checkShowSeparators.Size = New System.Drawing.Size(180, 28)
        Me.checkShowSeparators.TabIndex = 1
        Me.checkShowSeparators.Text = "Show icon separators"
        Me.ToolTip.SetToolTip(Me.checkShowSeparators, "Display separators between icon groups")
        Me.checkShowSeparators.UseVisualStyleBackColor = True
        '
        'checkShowRibbon
        '
        Me.checkShowRibbon.Dock = System.Windows.Forms.DockStyle.Fill
        Me.checkShowRibbon.Location = New System.Drawing.Point(33, 0)
        Me.checkShowRibbon.Margin = New System.Windows.Forms.Padding(5, 0, 1, 0)
        Me.checkShowRibbon.Name = "checkShowRibbon"
        Me.checkShowRibbon.Size = New System.Drawing.Size(180, 28)
        Me.checkShowRibbon.TabIndex = 2
        Me.checkShowRibbon.Text = "Show component tabs"
        Me.ToolTip.SetToolTip(Me.checkShowRibbon, "Show the component tabs")
        Me.checkShowRibbon.UseVisualStyleBackColor = True
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 32000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'CheckShowIcons
        '
        Me.CheckShowIcons.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CheckShowIcons.Location = New System.Drawing.Point(33, 28)
        Me.CheckShowIcons.Margin = New System.Windows.Forms.Padding(5, 0, 1, 0)
        Me.CheckShowIcons.Name = "checkShowIcons"
        Me.CheckShowIcons.Size = New System.Drawing.Size(180, 28)
        Me.CheckShowIcons.TabIndex = 7
        Me.CheckShowIcons.Text = "Show tab icons"
        Me.ToolTip.SetToolTip(Me.CheckShowIcons, "Show the component tabs")
        Me.CheckShowIcons.UseVisualStyleBackColor = True
        '
        'TableLayoutPanel1
        '
        Me.TableLayoutPanel1.ColumnCount = 2
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Controls.Add(Me.CheckShowIcons, 1, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.IconIconPanel, 0, 1)
        Me.TableLayoutPanel1.Controls.Add(Me.ShowAllIconPanel, 0, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.SeparatorIconPanel, 0, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.checkShowSeparators, 1, 2)
        Me.TableLayoutPanel1.Controls.Add(Me.checkShowRibbon, 1, 0)
        Me.TableLayoutPanel1.Controls.Add(Me.checkShowAll, 1, 3)
        Me.TableLayoutPanel1.Controls.Add(Me.RibbonIconPanel, 0, 0)
        Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
        Me.TableLayoutPanel1.RowCount = 5
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel1.Size = New System.Drawing.Size(214, 114)
        Me.TableLayoutPanel1.TabIndex = 3
        '
        'IconIconPanel
        '
        Me.IconIconPanel.Image = My.Resources.Res_CategoryIcons.Category_Params_16x16
        Me.IconIconPanel.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.IconIconPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.IconIconPanel.Location = New System.Drawing.Point(0, 28)
        Me.IconIconPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.IconIconPanel.Name = "IconIconPanel"
        Me.IconIconPanel.Size = New System.Drawing.Size(28, 28)
        Me.IconIconPanel.TabIndex = 6
        '
        'ShowAllIconPanel
        '
        Me.ShowAllIconPanel.Image = My.Resources.Res_MainMenu.ShowAllComponents_20x20
        Me.ShowAllIconPanel.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.ShowAllIconPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ShowAllIconPanel.Location = New System.Drawing.Point(0, 84)
        Me.ShowAllIconPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.ShowAllIconPanel.Name = "ShowAllIconPanel"
        Me.ShowAllIconPanel.Size = New System.Drawing.Size(28, 28)
        Me.ShowAllIconPanel.TabIndex = 5
        '
        'SeparatorIconPanel
        '
        Me.SeparatorIconPanel.Image = My.Resources.Res_MainMenu.ExposureSeparators_20x20
        Me.SeparatorIconPanel.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.SeparatorIconPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SeparatorIconPanel.Location = New System.Drawing.Point(0, 56)
        Me.SeparatorIconPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.SeparatorIconPanel.Name = "SeparatorIconPanel"
        Me.SeparatorIconPanel.Size = New System.Drawing.Size(28, 28)
        Me.SeparatorIconPanel.TabIndex = 4
        '
        'RibbonIconPanel
        '
        Me.RibbonIconPanel.Image = My.Resources.Res_MainMenu.ComponentTabs_20x20
        Me.RibbonIconPanel.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.RibbonIconPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RibbonIconPanel.Location = New System.Drawing.Point(0, 0)
        Me.RibbonIconPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.RibbonIconPanel.Name = "RibbonIconPanel"
        Me.RibbonIconPanel.Size = New System.Drawing.Size(28, 28)
        Me.RibbonIconPanel.TabIndex = 3
        '
        'GH_RibbonSettingsFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel1)
        Me.Name = "GH_RibbonSettingsFrontEnd"
        Me.Size = New System.Drawing.Size(214, 114)
        Me.TableLayoutPanel1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents checkShowAll As System.Windows.Forms.CheckBox
    Friend WithEvents checkShowSeparators As System.Windows.Forms.CheckBox
    Friend WithEvents checkShowRibbon As System.Windows.Forms.CheckBox
    Friend WithEvents CheckShowIcons As CheckBox
    Friend WithEvents ToolTip As ToolTip
    Friend WithEvents TableLayoutPanel1 As TableLayoutPanel
    Friend WithEvents RibbonIconPanel As GH_Label
    Friend WithEvents ShowAllIconPanel As GH_Label
    Friend WithEvents SeparatorIconPanel As GH_Label
    Friend WithEvents IconIconPanel As GH_Label
End Class
End Namespace
