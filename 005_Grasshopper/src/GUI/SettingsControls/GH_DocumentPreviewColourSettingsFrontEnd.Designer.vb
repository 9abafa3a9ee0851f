Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_DocumentPreviewColourSettingsFrontEnd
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GH_DocumentPreviewColourSettingsFrontEnd))
        Me.LabelSelected = New System.Windows.Forms.Label()
        Me.SelectedPreview = New GH_MaterialPreviewControl()
        Me.NormalPreview = New GH_MaterialPreviewControl()
        Me.LabelNormal = New System.Windows.Forms.Label()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
        Me.PanelLeft = New System.Windows.Forms.Panel()
        Me.PanelRight = New System.Windows.Forms.Panel()
        Me.TableLayoutPanel2.SuspendLayout()
        Me.PanelLeft.SuspendLayout()
        Me.PanelRight.SuspendLayout()
        Me.SuspendLayout()
        '
        'LabelSelected
        '
        Me.LabelSelected.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelSelected.Location = New System.Drawing.Point(218, 0)
        Me.LabelSelected.Name = "LabelSelected"
        Me.LabelSelected.Size = New System.Drawing.Size(210, 24)
        Me.LabelSelected.TabIndex = 3
        Me.LabelSelected.Text = "Selected"
        Me.LabelSelected.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'SelectedPreview
        '
        Me.SelectedPreview.AllowDrop = True
        Me.SelectedPreview.BackColor = System.Drawing.Color.White
        Me.SelectedPreview.BackgroundImage = CType(resources.GetObject("SelectedPreview.BackgroundImage"), System.Drawing.Image)
        Me.SelectedPreview.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.SelectedPreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SelectedPreview.Colour = System.Drawing.Color.HotPink
        Me.SelectedPreview.Location = New System.Drawing.Point(26, 29)
        Me.SelectedPreview.Margin = New System.Windows.Forms.Padding(0)
        Me.SelectedPreview.Name = "SelectedPreview"
        Me.SelectedPreview.Selected = False
        Me.SelectedPreview.SelectOnClick = False
        Me.SelectedPreview.Size = New System.Drawing.Size(100, 100)
        Me.SelectedPreview.TabIndex = 1
        Me.ToolTip.SetToolTip(Me.SelectedPreview, "Right click to adjust the colour of selected preview geometry of the current docu" &
        "ment")
        '
        'NormalPreview
        '
        Me.NormalPreview.AllowDrop = True
        Me.NormalPreview.BackColor = System.Drawing.Color.White
        Me.NormalPreview.BackgroundImage = CType(resources.GetObject("NormalPreview.BackgroundImage"), System.Drawing.Image)
        Me.NormalPreview.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom
        Me.NormalPreview.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.NormalPreview.Colour = System.Drawing.Color.Crimson
        Me.NormalPreview.Location = New System.Drawing.Point(24, 29)
        Me.NormalPreview.Margin = New System.Windows.Forms.Padding(0)
        Me.NormalPreview.Name = "NormalPreview"
        Me.NormalPreview.Selected = False
        Me.NormalPreview.SelectOnClick = False
        Me.NormalPreview.Size = New System.Drawing.Size(100, 100)
        Me.NormalPreview.TabIndex = 0
        Me.ToolTip.SetToolTip(Me.NormalPreview, "Right click to adjust the colour of unselected preview geometry of the current do" &
        "cument")
        '
        'LabelNormal
        '
        Me.LabelNormal.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LabelNormal.Location = New System.Drawing.Point(3, 0)
        Me.LabelNormal.Name = "LabelNormal"
        Me.LabelNormal.Size = New System.Drawing.Size(209, 24)
        Me.LabelNormal.TabIndex = 2
        Me.LabelNormal.Text = "Normal"
        Me.LabelNormal.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 32000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'TableLayoutPanel2
        '
        Me.TableLayoutPanel2.ColumnCount = 2
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.TableLayoutPanel2.Controls.Add(Me.LabelSelected, 1, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.LabelNormal, 0, 0)
        Me.TableLayoutPanel2.Controls.Add(Me.PanelLeft, 0, 1)
        Me.TableLayoutPanel2.Controls.Add(Me.PanelRight, 1, 1)
        Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
        Me.TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(3, 3, 3, 3)
        Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
        Me.TableLayoutPanel2.RowCount = 2
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.TableLayoutPanel2.Size = New System.Drawing.Size(400, 250)
        Me.TableLayoutPanel2.TabIndex = 2
        '
        'PanelLeft
        '
        Me.PanelLeft.Controls.Add(Me.NormalPreview)
        Me.PanelLeft.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelLeft.Location = New System.Drawing.Point(0, 24)
        Me.PanelLeft.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelLeft.Name = "PanelLeft"
        Me.PanelLeft.Size = New System.Drawing.Size(215, 240)
        Me.PanelLeft.TabIndex = 4
        '
        'PanelRight
        '
        Me.PanelRight.Controls.Add(Me.SelectedPreview)
        Me.PanelRight.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelRight.Location = New System.Drawing.Point(215, 24)
        Me.PanelRight.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelRight.Name = "PanelRight"
        Me.PanelRight.Size = New System.Drawing.Size(216, 240)
        Me.PanelRight.TabIndex = 5
        '
        'GH_DocumentPreviewColourSettingsFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.TableLayoutPanel2)
        Me.Margin = New System.Windows.Forms.Padding(12, 12, 12, 12)
        Me.Name = "GH_DocumentPreviewColourSettingsFrontEnd"
        Me.Size = New System.Drawing.Size(250, 140)
        Me.TableLayoutPanel2.ResumeLayout(False)
        Me.PanelLeft.ResumeLayout(False)
        Me.PanelRight.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LabelSelected As System.Windows.Forms.Label
    Friend WithEvents SelectedPreview As GH_MaterialPreviewControl
    Friend WithEvents NormalPreview As GH_MaterialPreviewControl
    Friend WithEvents LabelNormal As System.Windows.Forms.Label
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PanelLeft As System.Windows.Forms.Panel
    Friend WithEvents PanelRight As System.Windows.Forms.Panel

End Class
End Namespace
