Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EH_RemoteSwitchControl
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
    Me.chkCheckBox = New System.Windows.Forms.CheckBox()
    Me.SuspendLayout()
    '
    'chkCheckBox
    '
    Me.chkCheckBox.AutoSize = True
    Me.chkCheckBox.Dock = System.Windows.Forms.DockStyle.Left
    Me.chkCheckBox.Location = New System.Drawing.Point(5, 0)
    Me.chkCheckBox.Name = "chkCheckBox"
    Me.chkCheckBox.Size = New System.Drawing.Size(88, 18)
    Me.chkCheckBox.TabIndex = 0
    Me.chkCheckBox.Text = "<NickName>"
    Me.chkCheckBox.UseVisualStyleBackColor = False
    '
    'EH_RemoteSwitchControl
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.chkCheckBox)
    Me.DoubleBuffered = True
    Me.Name = "EH_RemoteSwitchControl"
    Me.Padding = New System.Windows.Forms.Padding(5, 0, 5, 2)
    Me.Size = New System.Drawing.Size(214, 20)
    Me.ResumeLayout(False)
    Me.PerformLayout()

  End Sub
  Friend WithEvents chkCheckBox As System.Windows.Forms.CheckBox

End Class
End Namespace
