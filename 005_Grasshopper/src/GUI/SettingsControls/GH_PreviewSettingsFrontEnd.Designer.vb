Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_PreviewSettingsFrontEnd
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
        Me.LayoutPanel = New System.Windows.Forms.TableLayoutPanel()
        Me.CustomMeshRadio = New System.Windows.Forms.RadioButton()
        Me.Panel4 = New Grasshopper.GUI.GH_Label()
        Me.RhinoMeshRadio = New System.Windows.Forms.RadioButton()
        Me.Panel3 = New Grasshopper.GUI.GH_Label()
        Me.SmoothMeshRadio = New System.Windows.Forms.RadioButton()
        Me.Panel2 = New Grasshopper.GUI.GH_Label()
        Me.CoarseMeshRadio = New System.Windows.Forms.RadioButton()
        Me.Panel1 = New Grasshopper.GUI.GH_Label()
        Me.PanelNoMeshIcon = New Grasshopper.GUI.GH_Label()
        Me.GumballIconPanel = New Grasshopper.GUI.GH_Label()
        Me.Separator1 = New Grasshopper.GUI.GH_HorizontalSeparator()
        Me.GumballCheck = New System.Windows.Forms.CheckBox()
        Me.NoMeshRadio = New System.Windows.Forms.RadioButton()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.LayoutPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'LayoutPanel
        '
        Me.LayoutPanel.ColumnCount = 2
        Me.LayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle())
        Me.LayoutPanel.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.LayoutPanel.Controls.Add(Me.CustomMeshRadio, 1, 6)
        Me.LayoutPanel.Controls.Add(Me.Panel4, 0, 6)
        Me.LayoutPanel.Controls.Add(Me.RhinoMeshRadio, 1, 5)
        Me.LayoutPanel.Controls.Add(Me.Panel3, 0, 5)
        Me.LayoutPanel.Controls.Add(Me.SmoothMeshRadio, 1, 4)
        Me.LayoutPanel.Controls.Add(Me.Panel2, 0, 4)
        Me.LayoutPanel.Controls.Add(Me.CoarseMeshRadio, 1, 3)
        Me.LayoutPanel.Controls.Add(Me.Panel1, 0, 3)
        Me.LayoutPanel.Controls.Add(Me.PanelNoMeshIcon, 0, 2)
        Me.LayoutPanel.Controls.Add(Me.GumballIconPanel, 0, 0)
        Me.LayoutPanel.Controls.Add(Me.Separator1, 0, 1)
        Me.LayoutPanel.Controls.Add(Me.GumballCheck, 1, 0)
        Me.LayoutPanel.Controls.Add(Me.NoMeshRadio, 1, 2)
        Me.LayoutPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.LayoutPanel.Location = New System.Drawing.Point(0, 0)
        Me.LayoutPanel.Margin = New System.Windows.Forms.Padding(3, 3, 3, 3)
        Me.LayoutPanel.Name = "LayoutPanel"
        Me.LayoutPanel.RowCount = 8
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 16.0!))
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle())
        Me.LayoutPanel.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.LayoutPanel.Size = New System.Drawing.Size(415, 388)
        Me.LayoutPanel.TabIndex = 0
        '
        'CustomMeshRadio
        '
        Me.CustomMeshRadio.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CustomMeshRadio.Location = New System.Drawing.Point(90, 329)
        Me.CustomMeshRadio.Margin = New System.Windows.Forms.Padding(20, 4, 0, 0)
        Me.CustomMeshRadio.Name = "CustomMeshRadio"
        Me.CustomMeshRadio.Size = New System.Drawing.Size(150, 24)
        Me.CustomMeshRadio.TabIndex = 12
        Me.CustomMeshRadio.Text = "Custom preview meshes"
        Me.ToolTip.SetToolTip(Me.CustomMeshRadio, "Use custom meshing settings for all preview geometry")
        Me.CustomMeshRadio.UseVisualStyleBackColor = True
        '
        'Panel4
        '
        Me.Panel4.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshCustom_24x24
        Me.Panel4.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel4.Location = New System.Drawing.Point(0, 321)
        Me.Panel4.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(30, 30)
        Me.Panel4.TabIndex = 11
        '
        'RhinoMeshRadio
        '
        Me.RhinoMeshRadio.Dock = System.Windows.Forms.DockStyle.Fill
        Me.RhinoMeshRadio.Location = New System.Drawing.Point(90, 271)
        Me.RhinoMeshRadio.Margin = New System.Windows.Forms.Padding(20, 4, 0, 0)
        Me.RhinoMeshRadio.Name = "RhinoMeshRadio"
        Me.RhinoMeshRadio.Size = New System.Drawing.Size(150, 24)
        Me.RhinoMeshRadio.TabIndex = 10
        Me.RhinoMeshRadio.Text = "Rhino preview meshes"
        Me.ToolTip.SetToolTip(Me.RhinoMeshRadio, "Use Rhino meshing settings for all preview geometry")
        Me.RhinoMeshRadio.UseVisualStyleBackColor = True
        '
        'Panel3
        '
        Me.Panel3.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshDocument_24x24
        Me.Panel3.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(0, 263)
        Me.Panel3.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(30, 30)
        Me.Panel3.TabIndex = 9
        '
        'SmoothMeshRadio
        '
        Me.SmoothMeshRadio.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SmoothMeshRadio.Location = New System.Drawing.Point(90, 213)
        Me.SmoothMeshRadio.Margin = New System.Windows.Forms.Padding(20, 4, 0, 0)
        Me.SmoothMeshRadio.Name = "SmoothMeshRadio"
        Me.SmoothMeshRadio.Size = New System.Drawing.Size(150, 24)
        Me.SmoothMeshRadio.TabIndex = 8
        Me.SmoothMeshRadio.Text = "Smooth preview meshes"
        Me.ToolTip.SetToolTip(Me.SmoothMeshRadio, "Use high quality meshing for all preview geometry")
        Me.SmoothMeshRadio.UseVisualStyleBackColor = True
        '
        'Panel2
        '
        Me.Panel2.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshSmooth_24x24
        Me.Panel2.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(0, 205)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(30, 30)
        Me.Panel2.TabIndex = 7
        '
        'CoarseMeshRadio
        '
        Me.CoarseMeshRadio.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CoarseMeshRadio.Location = New System.Drawing.Point(90, 155)
        Me.CoarseMeshRadio.Margin = New System.Windows.Forms.Padding(20, 4, 0, 0)
        Me.CoarseMeshRadio.Name = "CoarseMeshRadio"
        Me.CoarseMeshRadio.Size = New System.Drawing.Size(150, 24)
        Me.CoarseMeshRadio.TabIndex = 6
        Me.CoarseMeshRadio.Text = "Coarse preview meshes"
        Me.ToolTip.SetToolTip(Me.CoarseMeshRadio, "Use low quality meshing for all preview geometry")
        Me.CoarseMeshRadio.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshCoarse_24x24
        Me.Panel1.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 147)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(30, 30)
        Me.Panel1.TabIndex = 5
        '
        'PanelNoMeshIcon
        '
        Me.PanelNoMeshIcon.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshNone_24x24
        Me.PanelNoMeshIcon.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.PanelNoMeshIcon.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelNoMeshIcon.Location = New System.Drawing.Point(0, 89)
        Me.PanelNoMeshIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.PanelNoMeshIcon.Name = "PanelNoMeshIcon"
        Me.PanelNoMeshIcon.Size = New System.Drawing.Size(30, 30)
        Me.PanelNoMeshIcon.TabIndex = 3
        '
        'GumballIconPanel
        '
        Me.GumballIconPanel.Image = My.Resources.Res_CanvasToolbar.Preview_Gumballs_24x24
        Me.GumballIconPanel.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.GumballIconPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GumballIconPanel.Location = New System.Drawing.Point(0, 0)
        Me.GumballIconPanel.Margin = New System.Windows.Forms.Padding(0)
        Me.GumballIconPanel.Name = "GumballIconPanel"
        Me.GumballIconPanel.Size = New System.Drawing.Size(30, 30)
        Me.GumballIconPanel.TabIndex = 0
        '
        'Separator1
        '
        Me.LayoutPanel.SetColumnSpan(Me.Separator1, 2)
        Me.Separator1.DisplayMode = GH_SeparatorDisplay.EtchedFading
        Me.Separator1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Separator1.Location = New System.Drawing.Point(0, 58)
        Me.Separator1.Margin = New System.Windows.Forms.Padding(0)
        Me.Separator1.Name = "Separator1"
        Me.Separator1.Size = New System.Drawing.Size(415, 31)
        Me.Separator1.TabIndex = 1
        '
        'GumballCheck
        '
        Me.GumballCheck.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GumballCheck.Location = New System.Drawing.Point(90, 8)
        Me.GumballCheck.Margin = New System.Windows.Forms.Padding(20, 4, 0, 0)
        Me.GumballCheck.Name = "GumballCheck"
        Me.GumballCheck.Size = New System.Drawing.Size(150, 24)
        Me.GumballCheck.TabIndex = 2
        Me.GumballCheck.Text = "Display Gumballs"
        Me.ToolTip.SetToolTip(Me.GumballCheck, "Draw Gumballs for local data in selected Point and Plane parameters")
        Me.GumballCheck.UseVisualStyleBackColor = True
        '
        'NoMeshRadio
        '
        Me.NoMeshRadio.Dock = System.Windows.Forms.DockStyle.Fill
        Me.NoMeshRadio.Location = New System.Drawing.Point(90, 97)
        Me.NoMeshRadio.Margin = New System.Windows.Forms.Padding(20, 4, 0, 0)
        Me.NoMeshRadio.Name = "NoMeshRadio"
        Me.NoMeshRadio.Size = New System.Drawing.Size(150, 24)
        Me.NoMeshRadio.TabIndex = 4
        Me.NoMeshRadio.Text = "No preview meshes"
        Me.ToolTip.SetToolTip(Me.NoMeshRadio, "Disable meshing for all preview geometry")
        Me.NoMeshRadio.UseVisualStyleBackColor = True
        '
        'GH_PreviewSettingsFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.LayoutPanel)
        Me.Margin = New System.Windows.Forms.Padding(12, 12, 12, 12)
        Me.Name = "GH_PreviewSettingsFrontEnd"
        Me.Size = New System.Drawing.Size(200, 200)
        Me.LayoutPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents LayoutPanel As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents GumballIconPanel As Grasshopper.GUI.GH_Label
    Friend WithEvents Separator1 As Grasshopper.GUI.GH_HorizontalSeparator
    Friend WithEvents GumballCheck As System.Windows.Forms.CheckBox
    Friend WithEvents PanelNoMeshIcon As Grasshopper.GUI.GH_Label
    Friend WithEvents NoMeshRadio As System.Windows.Forms.RadioButton
    Friend WithEvents SmoothMeshRadio As System.Windows.Forms.RadioButton
    Friend WithEvents Panel2 As Grasshopper.GUI.GH_Label
    Friend WithEvents CoarseMeshRadio As System.Windows.Forms.RadioButton
    Friend WithEvents Panel1 As Grasshopper.GUI.GH_Label
    Friend WithEvents Panel4 As Grasshopper.GUI.GH_Label
    Friend WithEvents RhinoMeshRadio As System.Windows.Forms.RadioButton
    Friend WithEvents Panel3 As Grasshopper.GUI.GH_Label
    Friend WithEvents CustomMeshRadio As System.Windows.Forms.RadioButton
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
End Class
End Namespace
