Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_NotesEditor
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
    Me.Panel1 = New System.Windows.Forms.Panel
    Me.chkMultiline = New System.Windows.Forms.CheckBox
    Me.btnOK = New System.Windows.Forms.Button
    Me.btnCancel = New System.Windows.Forms.Button
    Me.txtNotes = New System.Windows.Forms.TextBox
    Me.Panel1.SuspendLayout()
    Me.SuspendLayout()
    '
    'Panel1
    '
    Me.Panel1.Controls.Add(Me.chkMultiline)
    Me.Panel1.Controls.Add(Me.btnOK)
    Me.Panel1.Controls.Add(Me.btnCancel)
    Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.Panel1.Location = New System.Drawing.Point(5, 239)
    Me.Panel1.Name = "Panel1"
    Me.Panel1.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Me.Panel1.Size = New System.Drawing.Size(382, 32)
    Me.Panel1.TabIndex = 0
    '
    'chkMultiline
    '
    Me.chkMultiline.AutoSize = True
    Me.chkMultiline.Dock = System.Windows.Forms.DockStyle.Left
    Me.chkMultiline.Location = New System.Drawing.Point(0, 8)
    Me.chkMultiline.Name = "chkMultiline"
    Me.chkMultiline.Size = New System.Drawing.Size(90, 24)
    Me.chkMultiline.TabIndex = 2
    Me.chkMultiline.Text = "Multiline Data"
    Me.chkMultiline.UseVisualStyleBackColor = True
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(222, 8)
    Me.btnOK.Name = "btnOK"
    Me.btnOK.Size = New System.Drawing.Size(80, 24)
    Me.btnOK.TabIndex = 1
    Me.btnOK.Text = "OK"
    '
    'btnCancel
    '
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnCancel.Location = New System.Drawing.Point(302, 8)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(80, 24)
    Me.btnCancel.TabIndex = 0
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'txtNotes
    '
    Me.txtNotes.AcceptsReturn = True
    Me.txtNotes.AcceptsTab = True
    Me.txtNotes.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtNotes.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtNotes.Location = New System.Drawing.Point(5, 5)
    Me.txtNotes.Multiline = True
    Me.txtNotes.Name = "txtNotes"
    Me.txtNotes.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
    Me.txtNotes.Size = New System.Drawing.Size(382, 234)
    Me.txtNotes.TabIndex = 1
    Me.txtNotes.Text = "Notes..."
    '
    'GH_NotesEditor
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(392, 276)
    Me.Controls.Add(Me.txtNotes)
    Me.Controls.Add(Me.Panel1)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
    Me.KeyPreview = True
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(350, 150)
    Me.Name = "GH_NotesEditor"
    Me.Padding = New System.Windows.Forms.Padding(5)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Notes"
    Me.Panel1.ResumeLayout(False)
    Me.Panel1.PerformLayout()
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents Panel1 As System.Windows.Forms.Panel
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents txtNotes As System.Windows.Forms.TextBox
  Friend WithEvents chkMultiline As System.Windows.Forms.CheckBox
End Class
End Namespace
