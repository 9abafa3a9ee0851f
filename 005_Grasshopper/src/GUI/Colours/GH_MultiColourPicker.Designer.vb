Namespace Grasshopper.GUI.Colours
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_MultiColourPicker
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
        Me.pnlButtons = New System.Windows.Forms.Panel()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.pnlPicker = New System.Windows.Forms.Panel()
        Me.tblButtons = New System.Windows.Forms.TableLayoutPanel()
        Me.btnDelete = New System.Windows.Forms.Button()
        Me.btnAdd = New System.Windows.Forms.Button()
        Me.pnlPalette = New System.Windows.Forms.Panel()
        Me.lstPalette = New Grasshopper.GUI.Colours.GH_MultiColourPalette()
        Me.ColourPicker = New Grasshopper.GUI.GH_ColourPicker()
        Me.pnlButtons.SuspendLayout()
        Me.pnlPicker.SuspendLayout()
        Me.tblButtons.SuspendLayout()
        Me.pnlPalette.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnOK)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(0, 341)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.pnlButtons.Size = New System.Drawing.Size(473, 32)
        Me.pnlButtons.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(313, 8)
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
        Me.btnCancel.Location = New System.Drawing.Point(393, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'pnlPicker
        '
        Me.pnlPicker.Controls.Add(Me.tblButtons)
        Me.pnlPicker.Controls.Add(Me.pnlPalette)
        Me.pnlPicker.Controls.Add(Me.ColourPicker)
        Me.pnlPicker.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlPicker.Location = New System.Drawing.Point(0, 0)
        Me.pnlPicker.Name = "pnlPicker"
        Me.pnlPicker.Size = New System.Drawing.Size(473, 341)
        Me.pnlPicker.TabIndex = 1
        '
        'tblButtons
        '
        Me.tblButtons.ColumnCount = 1
        Me.tblButtons.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblButtons.Controls.Add(Me.btnDelete, 0, 2)
        Me.tblButtons.Controls.Add(Me.btnAdd, 0, 1)
        Me.tblButtons.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblButtons.Location = New System.Drawing.Point(218, 0)
        Me.tblButtons.Name = "tblButtons"
        Me.tblButtons.RowCount = 4
        Me.tblButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tblButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.tblButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 36.0!))
        Me.tblButtons.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tblButtons.Size = New System.Drawing.Size(40, 341)
        Me.tblButtons.TabIndex = 5
        '
        'btnDelete
        '
        Me.btnDelete.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnDelete.FlatAppearance.BorderSize = 0
        Me.btnDelete.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnDelete.Image = My.Resources.Res_SignalIcons.Error_24x24
        Me.btnDelete.Location = New System.Drawing.Point(3, 173)
        Me.btnDelete.Name = "btnDelete"
        Me.btnDelete.Size = New System.Drawing.Size(34, 30)
        Me.btnDelete.TabIndex = 1
        Me.btnDelete.UseVisualStyleBackColor = True
        '
        'btnAdd
        '
        Me.btnAdd.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnAdd.FlatAppearance.BorderSize = 0
        Me.btnAdd.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.btnAdd.Image = My.Resources.Res_SignalIcons.OK_24x24
        Me.btnAdd.Location = New System.Drawing.Point(3, 137)
        Me.btnAdd.Name = "btnAdd"
        Me.btnAdd.Size = New System.Drawing.Size(34, 30)
        Me.btnAdd.TabIndex = 0
        Me.btnAdd.UseVisualStyleBackColor = True
        '
        'pnlPalette
        '
        Me.pnlPalette.AutoScroll = True
        Me.pnlPalette.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlPalette.Controls.Add(Me.lstPalette)
        Me.pnlPalette.Dock = System.Windows.Forms.DockStyle.Right
        Me.pnlPalette.Location = New System.Drawing.Point(258, 0)
        Me.pnlPalette.Name = "pnlPalette"
        Me.pnlPalette.Size = New System.Drawing.Size(215, 341)
        Me.pnlPalette.TabIndex = 4
        '
        'lstPalette
        '
        Me.lstPalette.Dock = System.Windows.Forms.DockStyle.Top
        Me.lstPalette.Location = New System.Drawing.Point(0, 0)
        Me.lstPalette.Name = "lstPalette"
        Me.lstPalette.Size = New System.Drawing.Size(211, 106)
        Me.lstPalette.TabIndex = 3
        '
        'ColourPicker
        '
        Me.ColourPicker.AllowNumericInput = True
        Me.ColourPicker.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ColourPicker.Colour = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.ColourPicker.Dock = System.Windows.Forms.DockStyle.Left
        Me.ColourPicker.Location = New System.Drawing.Point(0, 0)
        Me.ColourPicker.Name = "ColourPicker"
        Me.ColourPicker.Padding = New System.Windows.Forms.Padding(10, 5, 10, 10)
        Me.ColourPicker.ShowAlphaSlider = True
        Me.ColourPicker.ShowChannelSliders = True
        Me.ColourPicker.Size = New System.Drawing.Size(218, 341)
        Me.ColourPicker.TabIndex = 6
        '
        'GH_MultiColourPicker
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(473, 373)
        Me.Controls.Add(Me.pnlPicker)
        Me.Controls.Add(Me.pnlButtons)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.HelpButton = True
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GH_MultiColourPicker"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Multi colour picker"
        Me.pnlButtons.ResumeLayout(False)
        Me.pnlPicker.ResumeLayout(False)
        Me.tblButtons.ResumeLayout(False)
        Me.pnlPalette.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents pnlPicker As System.Windows.Forms.Panel
    Friend WithEvents lstPalette As Grasshopper.GUI.Colours.GH_MultiColourPalette
    Friend WithEvents pnlPalette As System.Windows.Forms.Panel
    Friend WithEvents tblButtons As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents btnAdd As System.Windows.Forms.Button
    Friend WithEvents btnDelete As System.Windows.Forms.Button
    Friend WithEvents ColourPicker As Grasshopper.GUI.GH_ColourPicker
End Class
End Namespace
