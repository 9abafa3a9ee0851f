Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_MarkupAttributesDialog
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
    Me.Panel = New Grasshopper.GUI.GH_DoubleBufferedPanel()
    Me.SuspendLayout()
    '
    'Panel
    '
    Me.Panel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.Panel.Location = New System.Drawing.Point(0, 0)
    Me.Panel.Margin = New System.Windows.Forms.Padding(0)
    Me.Panel.Name = "Panel"
    Me.Panel.TabIndex = 0
    '
    'GH_MarkupAttributesDialog
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(400, 24)
    Me.ControlBox = False
    Me.Controls.Add(Me.Panel)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
    Me.KeyPreview = True
    Me.Margin = New System.Windows.Forms.Padding(12, 12, 12, 12)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "GH_MarkupAttributesDialog"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents Panel As GH_DoubleBufferedPanel
End Class
End Namespace
