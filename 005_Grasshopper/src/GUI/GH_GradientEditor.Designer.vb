Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_GradientEditor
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
    Me.pnlControls = New System.Windows.Forms.Panel()
    Me.btnOK = New System.Windows.Forms.Button()
    Me.btnCancel = New System.Windows.Forms.Button()
    Me.tblControls = New System.Windows.Forms.TableLayoutPanel()
    Me.pnlGradient = New Grasshopper.GUI.GH_DoubleBufferedPanel()
    Me.propGrip = New System.Windows.Forms.PropertyGrid()
    Me.pnlControls.SuspendLayout()
    Me.tblControls.SuspendLayout()
    Me.SuspendLayout()
    '
    'pnlControls
    '
    Me.pnlControls.Controls.Add(Me.btnOK)
    Me.pnlControls.Controls.Add(Me.btnCancel)
    Me.pnlControls.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pnlControls.Location = New System.Drawing.Point(5, 164)
    Me.pnlControls.Name = "pnlControls"
    Me.pnlControls.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Me.pnlControls.Size = New System.Drawing.Size(717, 32)
    Me.pnlControls.TabIndex = 0
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(557, 8)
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
    Me.btnCancel.Location = New System.Drawing.Point(637, 8)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(80, 24)
    Me.btnCancel.TabIndex = 0
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'tblControls
    '
    Me.tblControls.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
    Me.tblControls.ColumnCount = 2
    Me.tblControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 250.0!))
    Me.tblControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblControls.Controls.Add(Me.pnlGradient, 1, 0)
    Me.tblControls.Controls.Add(Me.propGrip, 0, 0)
    Me.tblControls.Dock = System.Windows.Forms.DockStyle.Fill
    Me.tblControls.Location = New System.Drawing.Point(5, 5)
    Me.tblControls.Name = "tblControls"
    Me.tblControls.RowCount = 1
    Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.tblControls.Size = New System.Drawing.Size(717, 159)
    Me.tblControls.TabIndex = 1
    '
    'pnlGradient
    '
    Me.pnlGradient.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.pnlGradient.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pnlGradient.Location = New System.Drawing.Point(254, 2)
    Me.pnlGradient.Margin = New System.Windows.Forms.Padding(0)
    Me.pnlGradient.Name = "pnlGradient"
    Me.pnlGradient.Size = New System.Drawing.Size(461, 155)
    Me.pnlGradient.TabIndex = 0
    '
    'propGrip
    '
    Me.propGrip.Dock = System.Windows.Forms.DockStyle.Fill
    Me.propGrip.HelpVisible = False
    Me.propGrip.Location = New System.Drawing.Point(2, 2)
    Me.propGrip.Margin = New System.Windows.Forms.Padding(0)
    Me.propGrip.Name = "propGrip"
    Me.propGrip.SelectedObject = Me.pnlControls
    Me.propGrip.Size = New System.Drawing.Size(250, 155)
    Me.propGrip.TabIndex = 1
    Me.propGrip.ToolbarVisible = False
    '
    'GH_GradientEditor
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(727, 201)
    Me.Controls.Add(Me.tblControls)
    Me.Controls.Add(Me.pnlControls)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(450, 180)
    Me.Name = "GH_GradientEditor"
    Me.Padding = New System.Windows.Forms.Padding(5)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Gradient Editor"
    Me.pnlControls.ResumeLayout(False)
    Me.tblControls.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents pnlControls As System.Windows.Forms.Panel
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents tblControls As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents pnlGradient As Grasshopper.GUI.GH_DoubleBufferedPanel
  Friend WithEvents propGrip As System.Windows.Forms.PropertyGrid
End Class
End Namespace
