Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_MultilineGooEditor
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
        Me.DataBox = New System.Windows.Forms.TextBox()
        Me.tmlSelChecked = New System.Windows.Forms.Timer(Me.components)
        Me.tmrSelection = New System.Windows.Forms.Timer(Me.components)
        Me.InfoLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.PanelBlankInfo = New System.Windows.Forms.Panel()
        Me.PanelPathInfo = New System.Windows.Forms.Panel()
        Me.PanelLineInfo = New System.Windows.Forms.Panel()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.InfoLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'DataBox
        '
        Me.DataBox.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.DataBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DataBox.Font = New System.Drawing.Font("Courier New", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.DataBox.HideSelection = False
        Me.DataBox.Location = New System.Drawing.Point(0, 0)
        Me.DataBox.Multiline = True
        Me.DataBox.Name = "DataBox"
        Me.DataBox.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.DataBox.Size = New System.Drawing.Size(239, 210)
        Me.DataBox.TabIndex = 1
        Me.DataBox.WordWrap = False
        '
        'tmlSelChecked
        '
        Me.tmlSelChecked.Enabled = True
        Me.tmlSelChecked.Interval = 10
        '
        'tmrSelection
        '
        Me.tmrSelection.Interval = 10
        '
        'InfoLayout
        '
        Me.InfoLayout.BackColor = System.Drawing.SystemColors.Window
        Me.InfoLayout.ColumnCount = 3
        Me.InfoLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.InfoLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.InfoLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 25.0!))
        Me.InfoLayout.Controls.Add(Me.PanelBlankInfo, 1, 0)
        Me.InfoLayout.Controls.Add(Me.PanelPathInfo, 2, 0)
        Me.InfoLayout.Controls.Add(Me.PanelLineInfo, 0, 0)
        Me.InfoLayout.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.InfoLayout.Location = New System.Drawing.Point(0, 210)
        Me.InfoLayout.Name = "InfoLayout"
        Me.InfoLayout.RowCount = 1
        Me.InfoLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.InfoLayout.Size = New System.Drawing.Size(239, 30)
        Me.InfoLayout.TabIndex = 2
        '
        'PanelBlankInfo
        '
        Me.PanelBlankInfo.BackgroundImage = My.Resources.Res_MainMenu.MultiLineEditor_BlankInfo_24x24
        Me.PanelBlankInfo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PanelBlankInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelBlankInfo.Location = New System.Drawing.Point(79, 0)
        Me.PanelBlankInfo.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelBlankInfo.Name = "PanelBlankInfo"
        Me.PanelBlankInfo.Size = New System.Drawing.Size(79, 30)
        Me.PanelBlankInfo.TabIndex = 2
        Me.ToolTip.SetToolTip(Me.PanelBlankInfo, "Note that empty lines will be skipped. " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "If you wish to insert nu" & _
                "ll values you must enter <null> on a line.")
        '
        'PanelPathInfo
        '
        Me.PanelPathInfo.BackgroundImage = My.Resources.Res_MainMenu.MultiLineEditor_PathInfo_24x24
        Me.PanelPathInfo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PanelPathInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelPathInfo.Location = New System.Drawing.Point(158, 0)
        Me.PanelPathInfo.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelPathInfo.Name = "PanelPathInfo"
        Me.PanelPathInfo.Size = New System.Drawing.Size(81, 30)
        Me.PanelPathInfo.TabIndex = 1
        Me.ToolTip.SetToolTip(Me.PanelPathInfo, "You can start a new branch by typing a colon followed by path notation." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & ":{0}" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & ":{0;1;7" & _
                "}")
        '
        'PanelLineInfo
        '
        Me.PanelLineInfo.BackgroundImage = My.Resources.Res_MainMenu.MultiLineEditor_LineInfo_24x24
        Me.PanelLineInfo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Center
        Me.PanelLineInfo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelLineInfo.Location = New System.Drawing.Point(0, 0)
        Me.PanelLineInfo.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelLineInfo.Name = "PanelLineInfo"
        Me.PanelLineInfo.Size = New System.Drawing.Size(79, 30)
        Me.PanelLineInfo.TabIndex = 0
        Me.ToolTip.SetToolTip(Me.PanelLineInfo, "Every line will be parsed individually," & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "you cannot use multiple lines for a si" & _
                "ngle element.")
        '
        'ToolTip
        '
        Me.ToolTip.AutoPopDelay = 32000
        Me.ToolTip.InitialDelay = 500
        Me.ToolTip.ReshowDelay = 100
        '
        'GH_MultilineGooEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.DataBox)
        Me.Controls.Add(Me.InfoLayout)
        Me.DoubleBuffered = True
        Me.Name = "GH_MultilineGooEditor"
        Me.Size = New System.Drawing.Size(240, 240)
        Me.InfoLayout.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents DataBox As System.Windows.Forms.TextBox
    Friend WithEvents tmlSelChecked As System.Windows.Forms.Timer
    Friend WithEvents tmrSelection As System.Windows.Forms.Timer
    Friend WithEvents InfoLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents PanelLineInfo As System.Windows.Forms.Panel
    Friend WithEvents PanelPathInfo As System.Windows.Forms.Panel
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
    Friend WithEvents PanelBlankInfo As System.Windows.Forms.Panel
End Class
End Namespace
