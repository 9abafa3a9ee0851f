Namespace Grasshopper.GUI
  <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
  Partial Class GH_Slider_Obsolete

#Region " Component Designer generated code "

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
      Try
        If disposing Then
          If Not (components Is Nothing) Then
            components.Dispose()
          End If
        End If
      Finally
        MyBase.Dispose(disposing)
      End Try
    End Sub
    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
      Me.txtInput = New System.Windows.Forms.TextBox()
      Me.SuspendLayout()
      '
      'txtInput
      '
      Me.txtInput.BorderStyle = System.Windows.Forms.BorderStyle.None
      Me.txtInput.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.txtInput.Location = New System.Drawing.Point(3, 6)
      Me.txtInput.Name = "txtInput"
      Me.txtInput.Size = New System.Drawing.Size(100, 15)
      Me.txtInput.TabIndex = 0
      Me.txtInput.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
      '
      'GH_Slider
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.Controls.Add(Me.txtInput)
      Me.DoubleBuffered = True
      Me.Name = "GH_Slider"
      Me.Size = New System.Drawing.Size(255, 29)
      Me.ResumeLayout(False)
      Me.PerformLayout()

    End Sub
    Friend WithEvents txtInput As System.Windows.Forms.TextBox

#End Region

  End Class
End Namespace
