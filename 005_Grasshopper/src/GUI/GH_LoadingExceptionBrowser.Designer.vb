Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_LoadingExceptionBrowser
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
        Me.CopyAsText = New System.Windows.Forms.Button()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.ExportText = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.pnlExceptions = New System.Windows.Forms.Panel()
        Me.pnlButtons.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.CopyAsText)
        Me.pnlButtons.Controls.Add(Me.Panel1)
        Me.pnlButtons.Controls.Add(Me.ExportText)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(3, 323)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 4, 0, 0)
        Me.pnlButtons.Size = New System.Drawing.Size(347, 32)
        Me.pnlButtons.TabIndex = 0
        '
        'CopyAsText
        '
        Me.CopyAsText.Dock = System.Windows.Forms.DockStyle.Left
        Me.CopyAsText.Image = My.Resources.Res_MainMenu.SaveAs_20x20
        Me.CopyAsText.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.CopyAsText.Location = New System.Drawing.Point(79, 4)
        Me.CopyAsText.Name = "CopyAsText"
        Me.CopyAsText.Size = New System.Drawing.Size(100, 28)
        Me.CopyAsText.TabIndex = 3
        Me.CopyAsText.Text = "Copy As Text"
        Me.CopyAsText.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.CopyAsText.UseVisualStyleBackColor = True
        '
        'Panel1
        '
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel1.Location = New System.Drawing.Point(74, 4)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(5, 28)
        Me.Panel1.TabIndex = 2
        '
        'ExportText
        '
        Me.ExportText.Dock = System.Windows.Forms.DockStyle.Left
        Me.ExportText.Image = My.Resources.Res_MainMenu.Save_20x20
        Me.ExportText.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.ExportText.Location = New System.Drawing.Point(0, 4)
        Me.ExportText.Name = "ExportText"
        Me.ExportText.Size = New System.Drawing.Size(74, 28)
        Me.ExportText.TabIndex = 1
        Me.ExportText.Text = "Export…"
        Me.ExportText.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ExportText.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnCancel.Location = New System.Drawing.Point(267, 4)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 28)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Close"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'pnlExceptions
        '
        Me.pnlExceptions.AutoScroll = True
        Me.pnlExceptions.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.pnlExceptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlExceptions.Location = New System.Drawing.Point(3, 3)
        Me.pnlExceptions.Name = "pnlExceptions"
        Me.pnlExceptions.Size = New System.Drawing.Size(347, 320)
        Me.pnlExceptions.TabIndex = 1
        '
        'GH_LoadingExceptionBrowser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(353, 358)
        Me.Controls.Add(Me.pnlExceptions)
        Me.Controls.Add(Me.pnlButtons)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GH_LoadingExceptionBrowser"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Grasshopper Loading Errors"
        Me.pnlButtons.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents pnlExceptions As System.Windows.Forms.Panel
    Friend WithEvents ExportText As System.Windows.Forms.Button
    Friend WithEvents Panel1 As Panel
    Friend WithEvents CopyAsText As Button
End Class
End Namespace
