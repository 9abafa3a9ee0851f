Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_CanvasSettings_FrontEnd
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
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.checkLegacyMenu = New System.Windows.Forms.CheckBox()
    Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
    Me.GH_Label1 = New Grasshopper.GUI.GH_Label()
    Me.TableLayoutPanel1.SuspendLayout()
    Me.SuspendLayout()
    '
    'TableLayoutPanel1
    '
    Me.TableLayoutPanel1.ColumnCount = 2
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 56.0!))
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.Controls.Add(Me.checkLegacyMenu, 1, 0)
    Me.TableLayoutPanel1.Controls.Add(Me.GH_Label1, 0, 0)
    Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
    Me.TableLayoutPanel1.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    Me.TableLayoutPanel1.RowCount = 4
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 54.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 54.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 54.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.Size = New System.Drawing.Size(488, 63)
    Me.TableLayoutPanel1.TabIndex = 4
    '
    'checkLegacyMenu
    '
    Me.checkLegacyMenu.Dock = System.Windows.Forms.DockStyle.Fill
    Me.checkLegacyMenu.Location = New System.Drawing.Point(66, 0)
    Me.checkLegacyMenu.Margin = New System.Windows.Forms.Padding(10, 0, 2, 0)
    Me.checkLegacyMenu.Name = "checkLegacyMenu"
    Me.checkLegacyMenu.Size = New System.Drawing.Size(420, 54)
    Me.checkLegacyMenu.TabIndex = 2
    Me.checkLegacyMenu.Text = "Legacy menu"
    Me.ToolTip.SetToolTip(Me.checkLegacyMenu, "Use legacy pop-up menu for the Canvas. Use this option if you don't have a middle " &
        "mouse button")
    Me.checkLegacyMenu.UseVisualStyleBackColor = True
    '
    'ToolTip
    '
    Me.ToolTip.AutoPopDelay = 32000
    Me.ToolTip.InitialDelay = 500
    Me.ToolTip.ReshowDelay = 100
    '
    'GH_Label1
    '
    Me.GH_Label1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.GH_Label1.Image = My.Resources.Res_MainMenu.CanvasRadialMenu_20x20
    Me.GH_Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
    Me.GH_Label1.Location = New System.Drawing.Point(3, 3)
    Me.GH_Label1.Name = "GH_Label1"
    Me.GH_Label1.Size = New System.Drawing.Size(50, 48)
    Me.GH_Label1.TabIndex = 3
    Me.GH_Label1.Text = Nothing
    Me.GH_Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'GH_CanvasSettings_FrontEnd
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.TableLayoutPanel1)
    Me.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
    Me.Name = "GH_CanvasSettings_FrontEnd"
    Me.Size = New System.Drawing.Size(488, 63)
    Me.TableLayoutPanel1.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents TableLayoutPanel1 As Windows.Forms.TableLayoutPanel
  Friend WithEvents checkLegacyMenu As Windows.Forms.CheckBox
  Friend WithEvents ToolTip As Windows.Forms.ToolTip
  Friend WithEvents GH_Label1 As GH_Label
End Class
End Namespace
