Namespace Grasshopper.GUI
  <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
  Partial Class EH_ParseAssemblyProgressDialog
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
      Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(EH_ParseAssemblyProgressDialog))
      Me.barProgress = New EH_ProgressBar
      Me.SuspendLayout()
      '
      'barProgress
      '
      Me.barProgress.BackColor = System.Drawing.SystemColors.Window
      Me.barProgress.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
      Me.barProgress.Dock = System.Windows.Forms.DockStyle.Fill
      Me.barProgress.DrawPercentage = True
      Me.barProgress.DrawSteps = False
      Me.barProgress.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
      Me.barProgress.Location = New System.Drawing.Point(3, 3)
      Me.barProgress.Message = "Test message Test message Test message Test message"
      Me.barProgress.Name = "barProgress"
      Me.barProgress.Progress = 0.95R
      Me.barProgress.Size = New System.Drawing.Size(488, 22)
      Me.barProgress.TabIndex = 0
      '
      'EH_ParseAssemblyProgressDialog
      '
      Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
      Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
      Me.ClientSize = New System.Drawing.Size(494, 28)
      Me.ControlBox = False
      Me.Controls.Add(Me.barProgress)
      Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
      Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
      Me.MaximizeBox = False
      Me.MinimizeBox = False
      Me.Name = "EH_ParseAssemblyProgressDialog"
      Me.Padding = New System.Windows.Forms.Padding(3)
      Me.ShowIcon = False
      Me.ShowInTaskbar = False
      Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
      Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
      Me.Text = "  Component Assembly Loader"
      Me.ResumeLayout(False)

    End Sub
    Friend WithEvents barProgress As EH_ProgressBar
  End Class
End Namespace
