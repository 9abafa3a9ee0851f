Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_CanvasOverlaySettingsFrontEnd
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
        Me.TableLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.checkDisplayIncompatible = New System.Windows.Forms.CheckBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.checkDisplayObsolete = New System.Windows.Forms.CheckBox()
        Me.Separator = New GH_HorizontalSeparator()
        Me.GH_Label1 = New GH_Label()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'TableLayout
        '
        Me.TableLayout.ColumnCount = 2
        Me.TableLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.TableLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayout.Controls.Add(Me.checkDisplayIncompatible, 1, 2)
        Me.TableLayout.Controls.Add(Me.Panel1, 0, 2)
        Me.TableLayout.Controls.Add(Me.checkDisplayObsolete, 1, 0)
        Me.TableLayout.Controls.Add(Me.Separator, 0, 1)
        Me.TableLayout.Controls.Add(Me.GH_Label1, 0, 0)
        Me.TableLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayout.Location = New System.Drawing.Point(0, 0)
        Me.TableLayout.Margin = New System.Windows.Forms.Padding(12, 12, 12, 12)
        Me.TableLayout.Name = "TableLayout"
        Me.TableLayout.RowCount = 4
        Me.TableLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.TableLayout.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.TableLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayout.Size = New System.Drawing.Size(309, 95)
        Me.TableLayout.TabIndex = 1
        '
        'checkDisplayIncompatible
        '
        Me.checkDisplayIncompatible.Dock = System.Windows.Forms.DockStyle.Fill
        Me.checkDisplayIncompatible.Enabled = False
        Me.checkDisplayIncompatible.Location = New System.Drawing.Point(52, 48)
        Me.checkDisplayIncompatible.Margin = New System.Windows.Forms.Padding(20, 0, 4, 0)
        Me.checkDisplayIncompatible.Name = "checkDisplayIncompatible"
        Me.checkDisplayIncompatible.Size = New System.Drawing.Size(253, 32)
        Me.checkDisplayIncompatible.TabIndex = 6
        Me.checkDisplayIncompatible.Text = "Display Incompatible"
        Me.checkDisplayIncompatible.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 48)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(32, 32)
        Me.Panel1.TabIndex = 5
        '
        'checkDisplayObsolete
        '
        Me.checkDisplayObsolete.Dock = System.Windows.Forms.DockStyle.Fill
        Me.checkDisplayObsolete.Location = New System.Drawing.Point(52, 0)
        Me.checkDisplayObsolete.Margin = New System.Windows.Forms.Padding(20, 0, 4, 0)
        Me.checkDisplayObsolete.Name = "checkDisplayObsolete"
        Me.checkDisplayObsolete.Size = New System.Drawing.Size(253, 32)
        Me.checkDisplayObsolete.TabIndex = 3
        Me.checkDisplayObsolete.Text = "Display Obsolete"
        Me.ToolTip.SetToolTip(Me.checkDisplayObsolete, "If checked, Obsolete objects will be marked as such on the canvas.")
        Me.checkDisplayObsolete.UseVisualStyleBackColor = True
        '
        'Separator
        '
        Me.TableLayout.SetColumnSpan(Me.Separator, 2)
        Me.Separator.DisplayMode = GH_SeparatorDisplay.EtchedFading
        Me.Separator.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Separator.Location = New System.Drawing.Point(0, 32)
        Me.Separator.Margin = New System.Windows.Forms.Padding(0)
        Me.Separator.Name = "Separator"
        Me.Separator.Size = New System.Drawing.Size(309, 16)
        Me.Separator.TabIndex = 4
        '
        'GH_Label1
        '
        Me.GH_Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GH_Label1.Image = My.Resources.Res_Overlay.Obsolete_Overlay_24x24
        Me.GH_Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.GH_Label1.Location = New System.Drawing.Point(0, 0)
        Me.GH_Label1.Margin = New System.Windows.Forms.Padding(0)
        Me.GH_Label1.Name = "GH_Label1"
        Me.GH_Label1.Size = New System.Drawing.Size(32, 32)
        Me.GH_Label1.TabIndex = 7
        Me.GH_Label1.Text = Nothing
        Me.GH_Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 32000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'GH_CanvasOverlaySettingsFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayout)
        Me.Margin = New System.Windows.Forms.Padding(6)
        Me.Name = "GH_CanvasOverlaySettingsFrontEnd"
        Me.Size = New System.Drawing.Size(300, 75)
        Me.TableLayout.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents TableLayout As TableLayoutPanel
    Friend WithEvents checkDisplayIncompatible As CheckBox
    Friend WithEvents Panel1 As Panel
    Friend WithEvents checkDisplayObsolete As CheckBox
    Friend WithEvents Separator As GH_HorizontalSeparator
    Friend WithEvents ToolTip As ToolTip
    Friend WithEvents GH_Label1 As GH_Label
End Class
End Namespace
