Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_SourceCodeEditor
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
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.tblLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.pnlCustomContent = New System.Windows.Forms.Panel()
        Me.tblLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'tblLayout
        '
        Me.tblLayout.ColumnCount = 3
        Me.tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.tblLayout.Controls.Add(Me.btnOK, 1, 1)
        Me.tblLayout.Controls.Add(Me.btnCancel, 2, 1)
        Me.tblLayout.Controls.Add(Me.pnlCustomContent, 0, 1)
        Me.tblLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblLayout.Location = New System.Drawing.Point(3, 3)
        Me.tblLayout.Margin = New System.Windows.Forms.Padding(0)
        Me.tblLayout.Name = "tblLayout"
        Me.tblLayout.RowCount = 2
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
        Me.tblLayout.Size = New System.Drawing.Size(461, 268)
        Me.tblLayout.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnOK.Location = New System.Drawing.Point(301, 244)
        Me.btnOK.Margin = New System.Windows.Forms.Padding(0, 8, 2, 0)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(78, 24)
        Me.btnOK.TabIndex = 1
        Me.btnOK.Text = "OK"
        Me.btnOK.UseVisualStyleBackColor = True
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.btnCancel.Location = New System.Drawing.Point(383, 244)
        Me.btnCancel.Margin = New System.Windows.Forms.Padding(2, 8, 0, 0)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(78, 24)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'pnlCustomContent
        '
        Me.pnlCustomContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlCustomContent.Location = New System.Drawing.Point(0, 244)
        Me.pnlCustomContent.Margin = New System.Windows.Forms.Padding(0, 8, 4, 0)
        Me.pnlCustomContent.Name = "pnlCustomContent"
        Me.pnlCustomContent.Size = New System.Drawing.Size(297, 24)
        Me.pnlCustomContent.TabIndex = 3
        '
        'GH_SourceCodeEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(467, 274)
        Me.Controls.Add(Me.tblLayout)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GH_SourceCodeEditor"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "GH_FileParserSourceEditor"
        Me.tblLayout.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents tblLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Protected WithEvents pnlCustomContent As System.Windows.Forms.Panel
End Class
End Namespace
