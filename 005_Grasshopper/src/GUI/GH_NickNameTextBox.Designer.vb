Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_NickNameTextBox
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
    Me.pnlIcon = New GH_Label()
    Me.ttip = New System.Windows.Forms.ToolTip(Me.components)
    Me.SuspendLayout()
    '
    'txtName
    '
    Me.txtName.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
    Me.txtName.Dock = System.Windows.Forms.DockStyle.Fill
    Me.txtName.Location = New System.Drawing.Point(0, 0)
    Me.txtName.Name = "txtName"
    Me.txtName.Size = New System.Drawing.Size(157, 20)
    Me.txtName.TabIndex = 0
    '
    'pnlIcon
    '
    Me.pnlIcon.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
    Me.pnlIcon.Dock = System.Windows.Forms.DockStyle.Right
    Me.pnlIcon.Location = New System.Drawing.Point(157, 0)
    Me.pnlIcon.Name = "pnlIcon"
    Me.pnlIcon.Size = New System.Drawing.Size(24, 24)
    Me.pnlIcon.TabIndex = 1
    '
    'ttip
    '
    Me.ttip.AutoPopDelay = 32000
    Me.ttip.InitialDelay = 500
    Me.ttip.ReshowDelay = 100
    '
    'GH_NickNameTextBox
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.txtName)
    Me.Controls.Add(Me.pnlIcon)
    Me.Name = "GH_NickNameTextBox"
    Me.Size = New System.Drawing.Size(181, 20)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents txtName As System.Windows.Forms.TextBox
  Friend WithEvents pnlIcon As Grasshopper.GUI.GH_Label
  Friend WithEvents ttip As System.Windows.Forms.ToolTip

End Class
End Namespace
