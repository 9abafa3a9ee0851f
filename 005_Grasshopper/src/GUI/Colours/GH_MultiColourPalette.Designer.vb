Namespace Grasshopper.GUI.Colours
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_MultiColourPalette

  Inherits System.Windows.Forms.UserControl

#Region " Designer Properties and Methods "

  Private components As System.ComponentModel.IContainer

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

  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.SuspendLayout()
    '
    'GH_MultiColourPalette
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.DoubleBuffered = True
    Me.Name = "GH_MultiColourPalette"
    Me.Size = New System.Drawing.Size(253, 322)
    Me.ResumeLayout(False)

  End Sub

#End Region

End Class
End Namespace
