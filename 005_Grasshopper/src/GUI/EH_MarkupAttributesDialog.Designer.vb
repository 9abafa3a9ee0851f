Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EH_MarkupAttributesDialog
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
        Me.Panel2 = New System.Windows.Forms.Panel
        Me.cmbLineStyles = New System.Windows.Forms.ComboBox
        Me.Panel1 = New System.Windows.Forms.Panel
        Me.pnlColour = New Grasshopper.GUI.EH_DoubleBufferedPanel
        Me.Panel3 = New System.Windows.Forms.Panel
        Me.lnkOK = New System.Windows.Forms.LinkLabel
        Me.lnkCancel = New System.Windows.Forms.LinkLabel
        Me.sldWidth = New Grasshopper.GUI.EH_Slider
        Me.pnlTitleBar = New Grasshopper.GUI.EH_DoubleBufferedPanel
        Me.Panel2.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.cmbLineStyles)
        Me.Panel2.Controls.Add(Me.Panel1)
        Me.Panel2.Controls.Add(Me.pnlColour)
        Me.Panel2.Controls.Add(Me.Panel3)
        Me.Panel2.Controls.Add(Me.lnkOK)
        Me.Panel2.Controls.Add(Me.lnkCancel)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel2.Location = New System.Drawing.Point(152, 2)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Padding = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.Panel2.Size = New System.Drawing.Size(181, 22)
        Me.Panel2.TabIndex = 6
        '
        'cmbLineStyles
        '
        Me.cmbLineStyles.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmbLineStyles.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbLineStyles.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.cmbLineStyles.FormattingEnabled = True
        Me.cmbLineStyles.Items.AddRange(New Object() {"Solid", "Dot", "Dash", "DashDot", "DoubleDash"})
        Me.cmbLineStyles.Location = New System.Drawing.Point(5, 0)
        Me.cmbLineStyles.Name = "cmbLineStyles"
        Me.cmbLineStyles.Size = New System.Drawing.Size(85, 21)
        Me.cmbLineStyles.TabIndex = 3
        '
        'Panel1
        '
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel1.Location = New System.Drawing.Point(90, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(5, 22)
        Me.Panel1.TabIndex = 4
        '
        'pnlColour
        '
        Me.pnlColour.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlColour.Location = New System.Drawing.Point(95, 0)
        Me.pnlColour.Name = "pnlColour"
        Me.pnlColour.Size = New System.Drawing.Size(22, 22)
        Me.pnlColour.TabIndex = 2
        '
        'Panel3
        '
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Right
        Me.Panel3.Location = New System.Drawing.Point(117, 0)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(16, 22)
        Me.Panel3.TabIndex = 1
        '
        'lnkOK
        '
        Me.lnkOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.lnkOK.Image = My.Resources.Resources.OK_24x24
        Me.lnkOK.Location = New System.Drawing.Point(133, 0)
        Me.lnkOK.Name = "lnkOK"
        Me.lnkOK.Size = New System.Drawing.Size(24, 22)
        Me.lnkOK.TabIndex = 6
        '
        'lnkCancel
        '
        Me.lnkCancel.Dock = System.Windows.Forms.DockStyle.Right
        Me.lnkCancel.Image = My.Resources.Resources.Error_24x24
        Me.lnkCancel.Location = New System.Drawing.Point(157, 0)
        Me.lnkCancel.Name = "lnkCancel"
        Me.lnkCancel.Size = New System.Drawing.Size(24, 22)
        Me.lnkCancel.TabIndex = 5
        '
        'sldWidth
        '
        Me.sldWidth.BackColor = System.Drawing.SystemColors.Control
        Me.sldWidth.DisplayFormat = "{0}"
        Me.sldWidth.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sldWidth.DrawRail = True
        Me.sldWidth.GripBackColor = System.Drawing.SystemColors.Window
        Me.sldWidth.GripForeColor = System.Drawing.SystemColors.WindowText
        Me.sldWidth.Location = New System.Drawing.Point(18, 2)
        Me.sldWidth.Max = 30
        Me.sldWidth.Min = 1
        Me.sldWidth.Name = "sldWidth"
        Me.sldWidth.NumericFormat = "##0"
        Me.sldWidth.Size = New System.Drawing.Size(134, 22)
        Me.sldWidth.TabIndex = 3
        Me.sldWidth.TickFrequency = 10
        Me.sldWidth.Value = 1
        Me.sldWidth.ValueF = 1
        '
        'pnlTitleBar
        '
        Me.pnlTitleBar.BackColor = System.Drawing.SystemColors.Desktop
        Me.pnlTitleBar.Location = New System.Drawing.Point(-2, -2)
        Me.pnlTitleBar.Name = "pnlTitleBar"
        Me.pnlTitleBar.Size = New System.Drawing.Size(16, 32)
        Me.pnlTitleBar.TabIndex = 5
        '
        'EH_MarkupAttributesDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(335, 26)
        Me.ControlBox = False
        Me.Controls.Add(Me.sldWidth)
        Me.Controls.Add(Me.Panel2)
        Me.Controls.Add(Me.pnlTitleBar)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "EH_MarkupAttributesDialog"
        Me.Padding = New System.Windows.Forms.Padding(18, 2, 2, 2)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Panel2.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents sldWidth As Grasshopper.GUI.EH_Slider
    Friend WithEvents pnlTitleBar As Grasshopper.GUI.EH_DoubleBufferedPanel
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents pnlColour As Grasshopper.GUI.EH_DoubleBufferedPanel
    Friend WithEvents cmbLineStyles As System.Windows.Forms.ComboBox
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents lnkOK As System.Windows.Forms.LinkLabel
    Friend WithEvents lnkCancel As System.Windows.Forms.LinkLabel
End Class
End Namespace
