Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EH_StateObjectFrontEnd
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Me.tblContent = New System.Windows.Forms.TableLayoutPanel()
        Me.lblType = New System.Windows.Forms.Label()
        Me.chkInclude = New System.Windows.Forms.CheckBox()
        Me.lblIcon = New System.Windows.Forms.Label()
        Me.lblName = New System.Windows.Forms.Label()
        Me.tblContent.SuspendLayout()
        Me.SuspendLayout()
        '
        'tblContent
        '
        Me.tblContent.BackColor = System.Drawing.SystemColors.Window
        Me.tblContent.ColumnCount = 4
        Me.tblContent.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.tblContent.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 30.0!))
        Me.tblContent.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tblContent.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tblContent.Controls.Add(Me.lblType, 3, 0)
        Me.tblContent.Controls.Add(Me.chkInclude, 1, 0)
        Me.tblContent.Controls.Add(Me.lblIcon, 0, 0)
        Me.tblContent.Controls.Add(Me.lblName, 2, 0)
        Me.tblContent.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblContent.Location = New System.Drawing.Point(0, 0)
        Me.tblContent.Name = "tblContent"
        Me.tblContent.RowCount = 1
        Me.tblContent.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblContent.Size = New System.Drawing.Size(335, 27)
        Me.tblContent.TabIndex = 0
        '
        'lblType
        '
        Me.lblType.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblType.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.lblType.Location = New System.Drawing.Point(199, 2)
        Me.lblType.Margin = New System.Windows.Forms.Padding(2)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(134, 23)
        Me.lblType.TabIndex = 3
        Me.lblType.Text = "<type>"
        Me.lblType.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'chkInclude
        '
        Me.chkInclude.AutoSize = True
        Me.chkInclude.CheckAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.chkInclude.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkInclude.Location = New System.Drawing.Point(35, 3)
        Me.chkInclude.Margin = New System.Windows.Forms.Padding(5, 3, 3, 3)
        Me.chkInclude.Name = "chkInclude"
        Me.chkInclude.Size = New System.Drawing.Size(22, 21)
        Me.chkInclude.TabIndex = 0
        Me.chkInclude.UseVisualStyleBackColor = True
        '
        'lblIcon
        '
        Me.lblIcon.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblIcon.Location = New System.Drawing.Point(0, 0)
        Me.lblIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.lblIcon.Name = "lblIcon"
        Me.lblIcon.Size = New System.Drawing.Size(30, 27)
        Me.lblIcon.TabIndex = 1
        '
        'lblName
        '
        Me.lblName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblName.Location = New System.Drawing.Point(62, 2)
        Me.lblName.Margin = New System.Windows.Forms.Padding(2)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(133, 23)
        Me.lblName.TabIndex = 2
        Me.lblName.Text = "<name>"
        Me.lblName.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'EH_StateObjectFrontEnd
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.ControlDark
        Me.Controls.Add(Me.tblContent)
        Me.Name = "EH_StateObjectFrontEnd"
        Me.Padding = New System.Windows.Forms.Padding(0, 0, 0, 1)
        Me.Size = New System.Drawing.Size(335, 28)
        Me.tblContent.ResumeLayout(False)
        Me.tblContent.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tblContent As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents chkInclude As System.Windows.Forms.CheckBox
    Friend WithEvents lblIcon As System.Windows.Forms.Label
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents lblType As System.Windows.Forms.Label

End Class
End Namespace
