Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_GenericDataMultiLineTextBox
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
        Me.txtList = New Grasshopper.GUI.GH_MultilineStringEditor
        Me.SuspendLayout()
        '
        'txtList
        '
        Me.txtList.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.txtList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtList.Location = New System.Drawing.Point(0, 0)
        Me.txtList.Name = "txtList"
        Me.txtList.SelectedIndex = 0
        Me.txtList.Size = New System.Drawing.Size(158, 270)
        Me.txtList.TabIndex = 0
        '
        'GH_GenericDataMultiLineTextBox
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Window
        Me.Controls.Add(Me.txtList)
        Me.Name = "GH_GenericDataMultiLineTextBox"
        Me.Size = New System.Drawing.Size(158, 270)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents txtList As GH_MultilineStringEditor
End Class
End Namespace
