Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GH_ObjectMenuSettingsFrontEnd
    Inherits System.Windows.Forms.UserControl

    'UserControl successfully overrides Dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  Do not modify it
    ' using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.TableLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.checkShowParameterSubMenu = New System.Windows.Forms.CheckBox()
        Me.IconPanel = New Grasshopper.GUI.GH_Label()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayout
        '
        Me.TableLayout.ColumnCount = 2
        Me.TableLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 28.0!))
        Me.TableLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayout.Controls.Add(Me.checkShowParameterSubMenu, 1, 0)
        Me.TableLayout.Controls.Add(Me.IconPanel, 0, 0)
        Me.TableLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayout.Location = New System.Drawing.Point(0, 0)
        Me.TableLayout.Name = "TableLayout"
        Me.TableLayout.RowCount = 2
        Me.TableLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayout.Size = New System.Drawing.Size(278, 28)
        Me.TableLayout.TabIndex = 2
        '
        'checkShowParameterSubMenu
        '
        Me.checkShowParameterSubMenu.Dock = System.Windows.Forms.DockStyle.Fill
        Me.checkShowParameterSubMenu.Location = New System.Drawing.Point(33, 1)
        Me.checkShowParameterSubMenu.Margin = New System.Windows.Forms.Padding(5, 1, 1, 1)
        Me.checkShowParameterSubMenu.Name = "checkShowParameterSubMenu"
        Me.checkShowParameterSubMenu.Size = New System.Drawing.Size(244, 22)
        Me.checkShowParameterSubMenu.TabIndex = 3
        Me.checkShowParameterSubMenu.Text = "Show Parameter submenus"
        Me.ToolTip.SetToolTip(Me.checkShowParameterSubMenu, "When checked, input and output parameter menus will be included in the component m" &
        "enu")
        Me.checkShowParameterSubMenu.UseVisualStyleBackColor = True
        '
        'IconPanel
        '
        Me.IconPanel.Image = My.Resources.Res_MainMenu.ComponentCascadeMenus_20x20
        Me.IconPanel.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.IconPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.IconPanel.Location = New System.Drawing.Point(0, 0)
        Me.IconPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.IconPanel.Name = "IconPanel"
        Me.IconPanel.Size = New System.Drawing.Size(28, 24)
        Me.IconPanel.TabIndex = 4
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 32000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'GH_ObjectMenuSettingsFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayout)
        Me.Name = "GH_ObjectMenuSettingsFrontEnd"
        Me.Size = New System.Drawing.Size(278, 28)
        Me.TableLayout.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents TableLayout As TableLayoutPanel
    Friend WithEvents checkShowParameterSubMenu As CheckBox
    Friend WithEvents ToolTip As ToolTip
    Friend WithEvents IconPanel As GH_Label
End Class
End Namespace
