Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_FontBrowser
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
    Me.btnOK = New System.Windows.Forms.Button
    Me.btnCancel = New System.Windows.Forms.Button
    Me.lblFont = New System.Windows.Forms.Label
    Me.lnkSubstitution = New System.Windows.Forms.LinkLabel
    Dim Panel1 As System.Windows.Forms.Panel
    Dim TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
    Dim lblPrompt As System.Windows.Forms.Label
    Dim TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
    Dim lblArrow As System.Windows.Forms.Label
    Panel1 = New System.Windows.Forms.Panel
    TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel
    lblPrompt = New System.Windows.Forms.Label
    TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel
    lblArrow = New System.Windows.Forms.Label
    Panel1.SuspendLayout()
    TableLayoutPanel1.SuspendLayout()
    TableLayoutPanel2.SuspendLayout()
    Me.SuspendLayout()
    '
    'Panel1
    '
    Panel1.Controls.Add(Me.btnOK)
    Panel1.Controls.Add(Me.btnCancel)
    Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
    Panel1.Location = New System.Drawing.Point(3, 97)
    Panel1.Name = "pnlButtons"
    Panel1.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Panel1.Size = New System.Drawing.Size(586, 32)
    Panel1.TabIndex = 0
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(426, 8)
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
    Me.btnCancel.Location = New System.Drawing.Point(506, 8)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(80, 24)
    Me.btnCancel.TabIndex = 0
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'TableLayoutPanel1
    '
    TableLayoutPanel1.ColumnCount = 1
    TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    TableLayoutPanel1.Controls.Add(lblPrompt, 0, 0)
    TableLayoutPanel1.Controls.Add(TableLayoutPanel2, 0, 1)
    TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
    TableLayoutPanel1.Location = New System.Drawing.Point(3, 3)
    TableLayoutPanel1.Name = "tblLayout"
    TableLayoutPanel1.RowCount = 2
    TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 50.0!))
    TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    TableLayoutPanel1.Size = New System.Drawing.Size(586, 94)
    TableLayoutPanel1.TabIndex = 1
    '
    'lblPrompt
    '
    lblPrompt.Dock = System.Windows.Forms.DockStyle.Fill
    lblPrompt.Image = My.Resources.Res_SignalIcons.Warning_40x40
    lblPrompt.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
    lblPrompt.Location = New System.Drawing.Point(3, 3)
    lblPrompt.Margin = New System.Windows.Forms.Padding(3)
    lblPrompt.Name = "lblPrompt"
    lblPrompt.Size = New System.Drawing.Size(580, 44)
    lblPrompt.TabIndex = 0
    lblPrompt.Text = "                We're terribly sorry, but it seems a requested Font is" & _
        " not available on your computer." & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & _
        "                You can specify a font substitution here."
    lblPrompt.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'TableLayoutPanel2
    '
    TableLayoutPanel2.ColumnCount = 3
    TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
    TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
    TableLayoutPanel2.Controls.Add(Me.lblFont, 0, 0)
    TableLayoutPanel2.Controls.Add(lblArrow, 1, 0)
    TableLayoutPanel2.Controls.Add(Me.lnkSubstitution, 2, 0)
    TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Top
    TableLayoutPanel2.Location = New System.Drawing.Point(0, 66)
    TableLayoutPanel2.Margin = New System.Windows.Forms.Padding(0, 16, 0, 0)
    TableLayoutPanel2.Name = "tblMapping"
    TableLayoutPanel2.RowCount = 1
    TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    TableLayoutPanel2.Size = New System.Drawing.Size(586, 28)
    TableLayoutPanel2.TabIndex = 1
    '
    'lblFont
    '
    Me.lblFont.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.lblFont.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lblFont.Location = New System.Drawing.Point(0, 0)
    Me.lblFont.Margin = New System.Windows.Forms.Padding(0, 0, 5, 0)
    Me.lblFont.Name = "lblFont"
    Me.lblFont.Size = New System.Drawing.Size(278, 28)
    Me.lblFont.TabIndex = 1
    Me.lblFont.Text = "Requested Font"
    Me.lblFont.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'lblArrow
    '
    lblArrow.Dock = System.Windows.Forms.DockStyle.Fill
    lblArrow.Image = My.Resources.Res_GUI.Mapping_Operator_14x15
    lblArrow.Location = New System.Drawing.Point(284, 1)
    lblArrow.Margin = New System.Windows.Forms.Padding(1)
    lblArrow.Name = "lblArrow"
    lblArrow.Size = New System.Drawing.Size(18, 26)
    lblArrow.TabIndex = 2
    '
    'lnkSubstitution
    '
    Me.lnkSubstitution.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.lnkSubstitution.Dock = System.Windows.Forms.DockStyle.Fill
    Me.lnkSubstitution.Location = New System.Drawing.Point(308, 0)
    Me.lnkSubstitution.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
    Me.lnkSubstitution.Name = "lnkSubstitution"
    Me.lnkSubstitution.Size = New System.Drawing.Size(278, 28)
    Me.lnkSubstitution.TabIndex = 3
    Me.lnkSubstitution.TabStop = True
    Me.lnkSubstitution.Text = "Substituted Font"
    Me.lnkSubstitution.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'GH_FontBrowser
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(592, 132)
    Me.Controls.Add(TableLayoutPanel1)
    Me.Controls.Add(Panel1)
    Me.KeyPreview = True
    Me.MaximizeBox = False
    Me.MaximumSize = New System.Drawing.Size(2000, 170)
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(500, 170)
    Me.Name = "GH_FontBrowser"
    Me.Padding = New System.Windows.Forms.Padding(3)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Grasshopper Font Mapper"
    Panel1.ResumeLayout(False)
    TableLayoutPanel1.ResumeLayout(False)
    TableLayoutPanel2.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Public WithEvents lblFont As System.Windows.Forms.Label
  Public WithEvents lnkSubstitution As System.Windows.Forms.LinkLabel
  Private WithEvents btnOK As System.Windows.Forms.Button
  Private WithEvents btnCancel As System.Windows.Forms.Button
End Class
End Namespace
