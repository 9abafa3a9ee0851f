Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_PersistentDataEditor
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
    Me.propGrid = New System.Windows.Forms.PropertyGrid()
    Me.splPanels = New System.Windows.Forms.SplitContainer()
    Me.ProxyList = New Grasshopper.GUI.GH_MultilineStringEditor()
    Me.pnlButtons.SuspendLayout()
    CType(Me.splPanels, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.splPanels.Panel1.SuspendLayout()
    Me.splPanels.Panel2.SuspendLayout()
    Me.splPanels.SuspendLayout()
    Me.SuspendLayout()
    '
    'pnlButtons
    '
    Me.pnlButtons.Controls.Add(Me.btnOK)
    Me.pnlButtons.Controls.Add(Me.btnCancel)
    Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
    Me.pnlButtons.Location = New System.Drawing.Point(5, 416)
    Me.pnlButtons.Name = "pnlButtons"
    Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
    Me.pnlButtons.Size = New System.Drawing.Size(572, 32)
    Me.pnlButtons.TabIndex = 0
    '
    'btnOK
    '
    Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
    Me.btnOK.Location = New System.Drawing.Point(412, 8)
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
    Me.btnCancel.Location = New System.Drawing.Point(492, 8)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(80, 24)
    Me.btnCancel.TabIndex = 0
    Me.btnCancel.Text = "Cancel"
    Me.btnCancel.UseVisualStyleBackColor = True
    '
    'propGrid
    '
    Me.propGrid.Dock = System.Windows.Forms.DockStyle.Fill
    Me.propGrid.Location = New System.Drawing.Point(0, 0)
    Me.propGrid.Margin = New System.Windows.Forms.Padding(0)
    Me.propGrid.Name = "propGrid"
    Me.propGrid.Size = New System.Drawing.Size(322, 411)
    Me.propGrid.TabIndex = 3
    Me.propGrid.ToolbarVisible = False
    '
    'splPanels
    '
    Me.splPanels.Dock = System.Windows.Forms.DockStyle.Fill
    Me.splPanels.Location = New System.Drawing.Point(5, 5)
    Me.splPanels.Margin = New System.Windows.Forms.Padding(0)
    Me.splPanels.Name = "splPanels"
    '
    'splPanels.Panel1
    '
    Me.splPanels.Panel1.Controls.Add(Me.ProxyList)
    '
    'splPanels.Panel2
    '
    Me.splPanels.Panel2.Controls.Add(Me.propGrid)
    Me.splPanels.Size = New System.Drawing.Size(572, 411)
    Me.splPanels.SplitterDistance = 242
    Me.splPanels.SplitterWidth = 8
    Me.splPanels.TabIndex = 5
    '
    'ProxyList
    '
    Me.ProxyList.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
    Me.ProxyList.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ProxyList.Location = New System.Drawing.Point(0, 0)
    Me.ProxyList.Name = "ProxyList"
    Me.ProxyList.Padding = New System.Windows.Forms.Padding(2)
    Me.ProxyList.Size = New System.Drawing.Size(242, 411)
    Me.ProxyList.TabIndex = 7
    '
    'GH_PersistentDataEditor
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(582, 453)
    Me.ControlBox = False
    Me.Controls.Add(Me.splPanels)
    Me.Controls.Add(Me.pnlButtons)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
    Me.KeyPreview = True
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(300, 200)
    Me.Name = "GH_PersistentDataEditor"
    Me.Padding = New System.Windows.Forms.Padding(5)
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "GenericValueInterface"
    Me.pnlButtons.ResumeLayout(False)
    Me.splPanels.Panel1.ResumeLayout(False)
    Me.splPanels.Panel2.ResumeLayout(False)
    CType(Me.splPanels, System.ComponentModel.ISupportInitialize).EndInit()
    Me.splPanels.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents pnlButtons As System.Windows.Forms.Panel
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents propGrid As System.Windows.Forms.PropertyGrid
  Friend WithEvents splPanels As System.Windows.Forms.SplitContainer
  Friend WithEvents ProxyList As GH_MultilineStringEditor
End Class
End Namespace
