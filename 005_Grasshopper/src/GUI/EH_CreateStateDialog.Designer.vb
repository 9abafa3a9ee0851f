Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EH_CreateStateDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso Not (components Is Nothing) Then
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
        Me.pnlButtons = New System.Windows.Forms.Panel
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.tlbOptions = New System.Windows.Forms.ToolStrip
        Me.btnAll = New System.Windows.Forms.ToolStripButton
        Me.btnNone = New System.Windows.Forms.ToolStripButton
        Me.btnSelected = New System.Windows.Forms.ToolStripButton
        Me.btnInvert = New System.Windows.Forms.ToolStripButton
        Me.pnlStateObjects = New System.Windows.Forms.Panel
        Me.tblName = New System.Windows.Forms.TableLayoutPanel
        Me.lblName = New System.Windows.Forms.Label
        Me.txtName = New System.Windows.Forms.TextBox
        Me.pnlButtons.SuspendLayout()
        Me.tlbOptions.SuspendLayout()
        Me.tblName.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnOK)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(3, 338)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.pnlButtons.Size = New System.Drawing.Size(276, 32)
        Me.pnlButtons.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(116, 8)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(80, 24)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnCancel.Location = New System.Drawing.Point(196, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'tlbOptions
        '
        Me.tlbOptions.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tlbOptions.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnAll, Me.btnNone, Me.btnSelected, Me.btnInvert})
        Me.tlbOptions.Location = New System.Drawing.Point(3, 3)
        Me.tlbOptions.Name = "tlbOptions"
        Me.tlbOptions.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.tlbOptions.Size = New System.Drawing.Size(276, 31)
        Me.tlbOptions.TabIndex = 1
        Me.tlbOptions.Text = "ToolStrip1"
        '
        'btnAll
        '
        Me.btnAll.Image = Global.My.Resources.Resources.OK_24x24
        Me.btnAll.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnAll.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnAll.Name = "btnAll"
        Me.btnAll.Size = New System.Drawing.Size(46, 28)
        Me.btnAll.Text = "All"
        '
        'btnNone
        '
        Me.btnNone.Image = Global.My.Resources.Resources.Error_24x24
        Me.btnNone.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnNone.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnNone.Margin = New System.Windows.Forms.Padding(10, 1, 0, 2)
        Me.btnNone.Name = "btnNone"
        Me.btnNone.Size = New System.Drawing.Size(60, 28)
        Me.btnNone.Text = "None"
        '
        'btnSelected
        '
        Me.btnSelected.Image = Global.My.Resources.Resources.Info_24x24
        Me.btnSelected.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnSelected.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnSelected.Margin = New System.Windows.Forms.Padding(10, 1, 0, 2)
        Me.btnSelected.Name = "btnSelected"
        Me.btnSelected.Size = New System.Drawing.Size(76, 28)
        Me.btnSelected.Text = "Selected"
        '
        'btnInvert
        '
        Me.btnInvert.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnInvert.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnInvert.Margin = New System.Windows.Forms.Padding(10, 1, 0, 2)
        Me.btnInvert.Name = "btnInvert"
        Me.btnInvert.Size = New System.Drawing.Size(41, 28)
        Me.btnInvert.Text = "Invert"
        '
        'pnlStateObjects
        '
        Me.pnlStateObjects.AutoScroll = True
        Me.pnlStateObjects.BackColor = System.Drawing.SystemColors.Window
        Me.pnlStateObjects.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlStateObjects.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlStateObjects.Location = New System.Drawing.Point(3, 66)
        Me.pnlStateObjects.Name = "pnlStateObjects"
        Me.pnlStateObjects.Size = New System.Drawing.Size(276, 272)
        Me.pnlStateObjects.TabIndex = 2
        '
        'tblName
        '
        Me.tblName.ColumnCount = 2
        Me.tblName.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.tblName.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblName.Controls.Add(Me.lblName, 0, 0)
        Me.tblName.Controls.Add(Me.txtName, 1, 0)
        Me.tblName.Dock = System.Windows.Forms.DockStyle.Top
        Me.tblName.Location = New System.Drawing.Point(3, 34)
        Me.tblName.Name = "tblName"
        Me.tblName.RowCount = 1
        Me.tblName.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblName.Size = New System.Drawing.Size(276, 32)
        Me.tblName.TabIndex = 4
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblName.Location = New System.Drawing.Point(0, 0)
        Me.lblName.Margin = New System.Windows.Forms.Padding(0, 0, 0, 8)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(80, 24)
        Me.lblName.TabIndex = 0
        Me.lblName.Text = "State name"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'txtName
        '
        Me.txtName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtName.Location = New System.Drawing.Point(83, 3)
        Me.txtName.Name = "txtName"
        Me.txtName.Size = New System.Drawing.Size(190, 20)
        Me.txtName.TabIndex = 1
        Me.txtName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        '
        'EH_CreateStateDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(282, 373)
        Me.Controls.Add(Me.pnlStateObjects)
        Me.Controls.Add(Me.tblName)
        Me.Controls.Add(Me.tlbOptions)
        Me.Controls.Add(Me.pnlButtons)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(260, 220)
        Me.Name = "EH_CreateStateDialog"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "State Manager"
        Me.pnlButtons.ResumeLayout(False)
        Me.tlbOptions.ResumeLayout(False)
        Me.tlbOptions.PerformLayout()
        Me.tblName.ResumeLayout(False)
        Me.tblName.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents tlbOptions As System.Windows.Forms.ToolStrip
    Friend WithEvents pnlStateObjects As System.Windows.Forms.Panel
    Friend WithEvents btnAll As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnNone As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnSelected As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnInvert As System.Windows.Forms.ToolStripButton
    Friend WithEvents tblName As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents txtName As System.Windows.Forms.TextBox
End Class
End Namespace
