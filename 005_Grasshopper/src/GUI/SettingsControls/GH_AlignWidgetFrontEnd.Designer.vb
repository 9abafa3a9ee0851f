Namespace Grasshopper.GUI.SettingsControls
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_AlignWidgetFrontEnd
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
        Me.checkShow = New System.Windows.Forms.CheckBox()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.GH_Label1 = New Grasshopper.GUI.GH_Label()
        Me.SuspendLayout()
        '
        'checkShow
        '
        Me.checkShow.Dock = System.Windows.Forms.DockStyle.Fill
        Me.checkShow.Location = New System.Drawing.Point(58, 0)
        Me.checkShow.Margin = New System.Windows.Forms.Padding(0)
        Me.checkShow.Name = "checkShow"
        Me.checkShow.Size = New System.Drawing.Size(640, 46)
        Me.checkShow.TabIndex = 4
        Me.checkShow.Text = "Show Align widget"
        Me.checkShow.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel1.Location = New System.Drawing.Point(48, 0)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(10, 46)
        Me.Panel1.TabIndex = 6
        '
        'GH_Label1
        '
        Me.GH_Label1.Dock = System.Windows.Forms.DockStyle.Left
        Me.GH_Label1.Image = Global.My.Resources.Res_ObjectIcons.Widget_Align_24x24
        Me.GH_Label1.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.GH_Label1.Location = New System.Drawing.Point(0, 0)
        Me.GH_Label1.Margin = New System.Windows.Forms.Padding(0)
        Me.GH_Label1.Name = "GH_Label1"
        Me.GH_Label1.Size = New System.Drawing.Size(48, 46)
        Me.GH_Label1.TabIndex = 8
        Me.GH_Label1.Text = Nothing
        Me.GH_Label1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'GH_AlignWidgetFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.checkShow)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.GH_Label1)
        Me.Margin = New System.Windows.Forms.Padding(6, 6, 6, 6)
        Me.Name = "GH_AlignWidgetFrontEnd"
        Me.Size = New System.Drawing.Size(698, 46)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents checkShow As Windows.Forms.CheckBox
    Friend WithEvents Panel1 As Windows.Forms.Panel
    Friend WithEvents GH_Label1 As GUI.GH_Label
End Class
End Namespace
