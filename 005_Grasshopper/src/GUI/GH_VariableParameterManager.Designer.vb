Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class GH_VariableParameterManager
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
    Me.tblManager = New System.Windows.Forms.TableLayoutPanel()
    Me.pnlNewParam = New System.Windows.Forms.Panel()
    Me.txtNewName = New System.Windows.Forms.TextBox()
    Me.lblAdd = New System.Windows.Forms.Label()
    Me.pnlParams = New System.Windows.Forms.Panel()
    Me.GH_VariableParamProxy4 = New Grasshopper.GUI.GH_VariableParamProxy()
    Me.GH_VariableParamProxy3 = New Grasshopper.GUI.GH_VariableParamProxy()
    Me.GH_VariableParamProxy2 = New Grasshopper.GUI.GH_VariableParamProxy()
    Me.GH_VariableParamProxy1 = New Grasshopper.GUI.GH_VariableParamProxy()
    Me.pnlButtons.SuspendLayout()
    Me.tblManager.SuspendLayout()
    Me.pnlNewParam.SuspendLayout()
    Me.pnlParams.SuspendLayout()
    Me.SuspendLayout()
    '
    'pnlButtons
    '
    Me.pnlButtons.Controls.Add(Me.btnOK)
    Me.pnlButtons.Controls.Add(Me.btnCancel)
    Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pnlButtons.Location = New System.Drawing.Point(3, 187)
    Me.pnlButtons.Name = "pnlButtons"
    Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 16, 0, 0)
    Me.pnlButtons.Size = New System.Drawing.Size(236, 40)
    Me.pnlButtons.TabIndex = 0
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(76, 16)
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
    Me.btnCancel.Location = New System.Drawing.Point(156, 16)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(80, 24)
    Me.btnCancel.TabIndex = 0
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'tblManager
    '
    Me.tblManager.ColumnCount = 1
    Me.tblManager.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblManager.Controls.Add(Me.pnlNewParam, 0, 1)
    Me.tblManager.Controls.Add(Me.pnlParams, 0, 0)
    Me.tblManager.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tblManager.Location = New System.Drawing.Point(3, 3)
    Me.tblManager.Name = "tblManager"
    Me.tblManager.RowCount = 2
    Me.tblManager.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblManager.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
    Me.tblManager.Size = New System.Drawing.Size(236, 184)
    Me.tblManager.TabIndex = 1
    '
    'pnlNewParam
    '
    Me.pnlNewParam.AutoScroll = True
    Me.pnlNewParam.BackColor = System.Drawing.SystemColors.Window
    Me.pnlNewParam.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.pnlNewParam.Controls.Add(Me.txtNewName)
    Me.pnlNewParam.Controls.Add(Me.lblAdd)
    Me.pnlNewParam.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlNewParam.Location = New System.Drawing.Point(0, 154)
    Me.pnlNewParam.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlNewParam.Name = "pnlNewParam"
    Me.pnlNewParam.Padding = New System.Windows.Forms.Padding(2, 2, 0, 2)
    Me.pnlNewParam.Size = New System.Drawing.Size(236, 30)
    Me.pnlNewParam.TabIndex = 4
    '
    'txtNewName
    '
    Me.txtNewName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.txtNewName.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtNewName.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Me.txtNewName.Location = New System.Drawing.Point(2, 2)
    Me.txtNewName.Margin = New System.Windows.Forms.Padding(0, 0, 1, 0)
    Me.txtNewName.Name = "txtNewName"
    Me.txtNewName.Size = New System.Drawing.Size(200, 22)
    Me.txtNewName.TabIndex = 3
    Me.txtNewName.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
    '
    'lblAdd
    '
    Me.lblAdd.Cursor = System.Windows.Forms.Cursors.Hand
    Me.lblAdd.Dock = System.Windows.Forms.DockStyle.Right
    Me.lblAdd.Image = Global.My.Resources.Res_SignalIcons.OK_16x16
    Me.lblAdd.Location = New System.Drawing.Point(202, 2)
    Me.lblAdd.Margin = New System.Windows.Forms.Padding(0)
    Me.lblAdd.Name = "lblAdd"
    Me.lblAdd.Size = New System.Drawing.Size(30, 22)
    Me.lblAdd.TabIndex = 2
    '
    'pnlParams
    '
    Me.pnlParams.AutoScroll = True
    Me.pnlParams.BackColor = System.Drawing.SystemColors.Window
    Me.pnlParams.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.pnlParams.Controls.Add(Me.GH_VariableParamProxy4)
    Me.pnlParams.Controls.Add(Me.GH_VariableParamProxy3)
    Me.pnlParams.Controls.Add(Me.GH_VariableParamProxy2)
    Me.pnlParams.Controls.Add(Me.GH_VariableParamProxy1)
    Me.pnlParams.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlParams.Location = New System.Drawing.Point(0, 0)
    Me.pnlParams.Margin = New System.Windows.Forms.Padding(0, 0, 0, 10)
    Me.pnlParams.Name = "pnlParams"
    Me.pnlParams.Padding = New System.Windows.Forms.Padding(2, 2, 0, 2)
    Me.pnlParams.Size = New System.Drawing.Size(236, 144)
    Me.pnlParams.TabIndex = 3
    '
    'GH_VariableParamProxy4
    '
    Me.GH_VariableParamProxy4.BackColor = System.Drawing.SystemColors.Window
    Me.GH_VariableParamProxy4.Deleted = True
    Me.GH_VariableParamProxy4.Dock = System.Windows.Forms.DockStyle.Top
    Me.GH_VariableParamProxy4.ID = New System.Guid("00000000-0000-0000-0000-000000000000")
    Me.GH_VariableParamProxy4.Location = New System.Drawing.Point(2, 68)
    Me.GH_VariableParamProxy4.Mutable = True
    Me.GH_VariableParamProxy4.Name = "GH_VariableParamProxy4"
    Me.GH_VariableParamProxy4.NickName = "VarParam 02"
    Me.GH_VariableParamProxy4.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
    Me.GH_VariableParamProxy4.Size = New System.Drawing.Size(230, 22)
    Me.GH_VariableParamProxy4.TabIndex = 3
    Me.GH_VariableParamProxy4.Variable = True
    '
    'GH_VariableParamProxy3
    '
    Me.GH_VariableParamProxy3.BackColor = System.Drawing.SystemColors.Window
    Me.GH_VariableParamProxy3.Deleted = False
    Me.GH_VariableParamProxy3.Dock = System.Windows.Forms.DockStyle.Top
    Me.GH_VariableParamProxy3.ID = New System.Guid("00000000-0000-0000-0000-000000000000")
    Me.GH_VariableParamProxy3.Location = New System.Drawing.Point(2, 46)
    Me.GH_VariableParamProxy3.Mutable = False
    Me.GH_VariableParamProxy3.Name = "GH_VariableParamProxy3"
    Me.GH_VariableParamProxy3.NickName = "VarParam 01"
    Me.GH_VariableParamProxy3.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
    Me.GH_VariableParamProxy3.Size = New System.Drawing.Size(230, 22)
    Me.GH_VariableParamProxy3.TabIndex = 2
    Me.GH_VariableParamProxy3.Variable = True
    '
    'GH_VariableParamProxy2
    '
    Me.GH_VariableParamProxy2.BackColor = System.Drawing.SystemColors.Window
    Me.GH_VariableParamProxy2.Deleted = False
    Me.GH_VariableParamProxy2.Dock = System.Windows.Forms.DockStyle.Top
    Me.GH_VariableParamProxy2.ID = New System.Guid("00000000-0000-0000-0000-000000000000")
    Me.GH_VariableParamProxy2.Location = New System.Drawing.Point(2, 24)
    Me.GH_VariableParamProxy2.Mutable = True
    Me.GH_VariableParamProxy2.Name = "GH_VariableParamProxy2"
    Me.GH_VariableParamProxy2.NickName = "LockedParam 02"
    Me.GH_VariableParamProxy2.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
    Me.GH_VariableParamProxy2.Size = New System.Drawing.Size(230, 22)
    Me.GH_VariableParamProxy2.TabIndex = 1
    Me.GH_VariableParamProxy2.Variable = False
    '
    'GH_VariableParamProxy1
    '
    Me.GH_VariableParamProxy1.BackColor = System.Drawing.SystemColors.Window
    Me.GH_VariableParamProxy1.Deleted = False
    Me.GH_VariableParamProxy1.Dock = System.Windows.Forms.DockStyle.Top
    Me.GH_VariableParamProxy1.ID = New System.Guid("00000000-0000-0000-0000-000000000000")
    Me.GH_VariableParamProxy1.Location = New System.Drawing.Point(2, 2)
    Me.GH_VariableParamProxy1.Mutable = True
    Me.GH_VariableParamProxy1.Name = "GH_VariableParamProxy1"
    Me.GH_VariableParamProxy1.NickName = "LockedParam 01"
    Me.GH_VariableParamProxy1.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
    Me.GH_VariableParamProxy1.Size = New System.Drawing.Size(230, 22)
    Me.GH_VariableParamProxy1.TabIndex = 0
    Me.GH_VariableParamProxy1.Variable = False
    '
    'GH_VariableParameterManager
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(242, 230)
    Me.Controls.Add(Me.tblManager)
    Me.Controls.Add(Me.pnlButtons)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(200, 220)
    Me.Name = "GH_VariableParameterManager"
    Me.Padding = New System.Windows.Forms.Padding(3)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Variable Parameters"
    Me.pnlButtons.ResumeLayout(False)
    Me.tblManager.ResumeLayout(False)
    Me.pnlNewParam.ResumeLayout(False)
    Me.pnlNewParam.PerformLayout()
    Me.pnlParams.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents pnlButtons As System.Windows.Forms.Panel
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents tblManager As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents pnlParams As System.Windows.Forms.Panel
  Friend WithEvents GH_VariableParamProxy1 As Grasshopper.GUI.GH_VariableParamProxy
  Friend WithEvents pnlNewParam As System.Windows.Forms.Panel
  Friend WithEvents txtNewName As System.Windows.Forms.TextBox
  Friend WithEvents lblAdd As System.Windows.Forms.Label
  Friend WithEvents GH_VariableParamProxy4 As Grasshopper.GUI.GH_VariableParamProxy
  Friend WithEvents GH_VariableParamProxy3 As Grasshopper.GUI.GH_VariableParamProxy
  Friend WithEvents GH_VariableParamProxy2 As Grasshopper.GUI.GH_VariableParamProxy
End Class
End Namespace
