Namespace Grasshopper
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
<System.ComponentModel.Browsable(False)> _
Partial Class GH_RCP_TestForm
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
        Me.pnlContainer = New System.Windows.Forms.Panel
        Me.rcpStack = New Grasshopper.GUI.RemotePanel.GH_FrontEnd
        Me.pnlContainer.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlContainer
        '
        Me.pnlContainer.AutoScroll = True
        Me.pnlContainer.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlContainer.Controls.Add(Me.rcpStack)
        Me.pnlContainer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlContainer.Location = New System.Drawing.Point(0, 0)
        Me.pnlContainer.Name = "pnlContainer"
        Me.pnlContainer.Size = New System.Drawing.Size(302, 387)
        Me.pnlContainer.TabIndex = 0
        '
        'rcpStack
        '
        Me.rcpStack.BackColor = System.Drawing.SystemColors.Control
        Me.rcpStack.Dock = System.Windows.Forms.DockStyle.Fill
        Me.rcpStack.EditMode = False
        Me.rcpStack.Location = New System.Drawing.Point(0, 0)
        Me.rcpStack.Name = "rcpStack"
        Me.rcpStack.Size = New System.Drawing.Size(298, 383)
        Me.rcpStack.TabIndex = 0
        '
        'GH_RCP_TestForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(302, 387)
        Me.Controls.Add(Me.pnlContainer)
        Me.Name = "GH_RCP_TestForm"
        Me.Text = "GH_RCP_TestForm"
        Me.pnlContainer.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlContainer As System.Windows.Forms.Panel
    Friend WithEvents rcpStack As Grasshopper.GUI.RemotePanel.GH_FrontEnd
End Class
End Namespace
