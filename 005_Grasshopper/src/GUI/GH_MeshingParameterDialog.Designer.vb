Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_MeshingParameterDialog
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
    Me.MeshingParameters = New GH_MeshingParametersFrontEnd()
    Dim Panel1 As System.Windows.Forms.Panel
    Dim btnOK As System.Windows.Forms.Button
    Dim btnCancel As System.Windows.Forms.Button
    Panel1 = New System.Windows.Forms.Panel()
    btnOK = New System.Windows.Forms.Button()
    btnCancel = New System.Windows.Forms.Button()
    Panel1.SuspendLayout()
    Me.SuspendLayout()
    '
    'Panel1
    '
    Panel1.Controls.Add(btnOK)
    Panel1.Controls.Add(btnCancel)
    Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
    Panel1.Location = New System.Drawing.Point(5, 409)
    Panel1.Name = "Panel1"
    Panel1.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Panel1.Size = New System.Drawing.Size(244, 32)
    Panel1.TabIndex = 2
    '
    'btnOK
    '
    btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    btnOK.Dock = System.Windows.Forms.DockStyle.Right
    btnOK.Location = New System.Drawing.Point(84, 8)
    btnOK.Name = "btnOK"
    btnOK.Size = New System.Drawing.Size(80, 24)
    btnOK.TabIndex = 1
    btnOK.Text = "OK"
    btnOK.UseVisualStyleBackColor = True
    '
    'btnCancel
    '
    btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    btnCancel.Dock = System.Windows.Forms.DockStyle.Right
    btnCancel.Location = New System.Drawing.Point(164, 8)
    btnCancel.Name = "btnCancel"
    btnCancel.Size = New System.Drawing.Size(80, 24)
    btnCancel.TabIndex = 0
    btnCancel.Text = "Cancel"
    btnCancel.UseVisualStyleBackColor = True
    '
    'MeshingParameters
    '
    Me.MeshingParameters.AutoScroll = True
    Me.MeshingParameters.Dock = System.Windows.Forms.DockStyle.Fill
    Me.MeshingParameters.Location = New System.Drawing.Point(5, 5)
    Me.MeshingParameters.Name = "MeshingParameters"
    Me.MeshingParameters.Parameters = Nothing
    Me.MeshingParameters.Size = New System.Drawing.Size(244, 404)
    Me.MeshingParameters.TabIndex = 3
    '
    'GH_MeshParameterDialog
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(254, 446)
    Me.Controls.Add(Me.MeshingParameters)
    Me.Controls.Add(Panel1)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(260, 480)
    Me.Name = "GH_MeshParameterDialog"
    Me.Padding = New System.Windows.Forms.Padding(5)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Mesh Parameters"
    Panel1.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub

  Public WithEvents MeshingParameters As GH_MeshingParametersFrontEnd
End Class
End Namespace
