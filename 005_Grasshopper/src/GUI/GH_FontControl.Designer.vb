Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_FontControl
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
        Me.FontLabel = New System.Windows.Forms.LinkLabel
        Me.FontScroller = New Grasshopper.GUI.GH_FontScroller
        Me.SuspendLayout()
        '
        'FontLabel
        '
        Me.FontLabel.Dock = System.Windows.Forms.DockStyle.Top
        Me.FontLabel.Location = New System.Drawing.Point(0, 0)
        Me.FontLabel.Margin = New System.Windows.Forms.Padding(0)
        Me.FontLabel.Name = "FontLabel"
        Me.FontLabel.Size = New System.Drawing.Size(490, 30)
        Me.FontLabel.TabIndex = 0
        Me.FontLabel.TabStop = True
        Me.FontLabel.Text = "Font Name 12pt Bold"
        Me.FontLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'FontScroller
        '
        Me.FontScroller.Dock = System.Windows.Forms.DockStyle.Fill
        Me.FontScroller.Location = New System.Drawing.Point(0, 30)
        Me.FontScroller.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
        Me.FontScroller.Name = "FontScroller"
        Me.FontScroller.PostPaintDelegate = Nothing
        Me.FontScroller.Size = New System.Drawing.Size(490, 116)
        Me.FontScroller.TabIndex = 1
        '
        'GH_FontControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Controls.Add(Me.FontScroller)
        Me.Controls.Add(Me.FontLabel)
        Me.Margin = New System.Windows.Forms.Padding(0, 1, 0, 1)
        Me.Name = "GH_FontControl"
        Me.Size = New System.Drawing.Size(490, 146)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents FontLabel As System.Windows.Forms.LinkLabel
    Friend WithEvents FontScroller As GH_FontScroller
End Class
End Namespace
