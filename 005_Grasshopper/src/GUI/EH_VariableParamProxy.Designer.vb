Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EH_VariableParamProxy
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
    Me.txtName = New System.Windows.Forms.TextBox()
    Me.lblDelete = New System.Windows.Forms.Label()
    Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
    Me.SuspendLayout()
    '
    'txtName
    '
    Me.txtName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.txtName.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtName.Location = New System.Drawing.Point(0, 0)
    Me.txtName.Name = "txtName"
    Me.txtName.Size = New System.Drawing.Size(210, 20)
    Me.txtName.TabIndex = 1
    '
    'lblDelete
    '
    Me.lblDelete.Cursor = System.Windows.Forms.Cursors.Hand
    Me.lblDelete.Dock = System.Windows.Forms.DockStyle.Right
    Me.lblDelete.Image = My.Resources.Resources.Error_16x16
    Me.lblDelete.Location = New System.Drawing.Point(210, 0)
    Me.lblDelete.Name = "lblDelete"
    Me.lblDelete.Size = New System.Drawing.Size(30, 20)
    Me.lblDelete.TabIndex = 0
    '
    'EH_VariableParamProxy
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.SystemColors.Window
    Me.Controls.Add(Me.txtName)
    Me.Controls.Add(Me.lblDelete)
    Me.Name = "EH_VariableParamProxy"
    Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 2)
    Me.Size = New System.Drawing.Size(240, 22)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents lblDelete As System.Windows.Forms.Label
  Friend WithEvents txtName As System.Windows.Forms.TextBox
  Friend WithEvents ToolTip As System.Windows.Forms.ToolTip

End Class
End Namespace
