Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_VersionHistoryRelease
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
        Me.ContentPanel = New Grasshopper.GUI.GH_DoubleBufferedPanel()
        Me.VersionText = New System.Windows.Forms.Label()
        Me.BugFixList = New System.Windows.Forms.TextBox()
        Me.MessageList = New System.Windows.Forms.TextBox()
        Me.FeatureList = New System.Windows.Forms.TextBox()
        Me.ContentPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContentPanel
        '
        Me.ContentPanel.Controls.Add(Me.VersionText)
        Me.ContentPanel.Controls.Add(Me.BugFixList)
        Me.ContentPanel.Controls.Add(Me.MessageList)
        Me.ContentPanel.Controls.Add(Me.FeatureList)
        Me.ContentPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ContentPanel.Location = New System.Drawing.Point(0, 0)
        Me.ContentPanel.Name = "ContentPanel"
        Me.ContentPanel.Size = New System.Drawing.Size(540, 274)
        Me.ContentPanel.TabIndex = 1
        '
        'VersionText
        '
        Me.VersionText.BackColor = System.Drawing.SystemColors.ControlDarkDark
        Me.VersionText.Cursor = System.Windows.Forms.Cursors.Hand
        Me.VersionText.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Italic, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.VersionText.ForeColor = System.Drawing.SystemColors.Window
        Me.VersionText.Location = New System.Drawing.Point(23, 16)
        Me.VersionText.Name = "VersionText"
        Me.VersionText.Size = New System.Drawing.Size(493, 20)
        Me.VersionText.TabIndex = 4
        Me.VersionText.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'BugFixList
        '
        Me.BugFixList.BackColor = System.Drawing.SystemColors.Window
        Me.BugFixList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.BugFixList.Location = New System.Drawing.Point(23, 212)
        Me.BugFixList.Multiline = True
        Me.BugFixList.Name = "BugFixList"
        Me.BugFixList.ReadOnly = True
        Me.BugFixList.Size = New System.Drawing.Size(493, 34)
        Me.BugFixList.TabIndex = 3
        '
        'MessageList
        '
        Me.MessageList.BackColor = System.Drawing.Color.DarkOrange
        Me.MessageList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.MessageList.Location = New System.Drawing.Point(23, 69)
        Me.MessageList.Multiline = True
        Me.MessageList.Name = "MessageList"
        Me.MessageList.ReadOnly = True
        Me.MessageList.Size = New System.Drawing.Size(493, 30)
        Me.MessageList.TabIndex = 2
        '
        'FeatureList
        '
        Me.FeatureList.BackColor = System.Drawing.SystemColors.Window
        Me.FeatureList.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.FeatureList.Location = New System.Drawing.Point(23, 139)
        Me.FeatureList.Multiline = True
        Me.FeatureList.Name = "FeatureList"
        Me.FeatureList.ReadOnly = True
        Me.FeatureList.Size = New System.Drawing.Size(493, 34)
        Me.FeatureList.TabIndex = 1
        '
        'GH_VersionHistoryRelease
        '
        Me.Controls.Add(Me.ContentPanel)
        Me.Name = "GH_VersionHistoryRelease"
        Me.Size = New System.Drawing.Size(540, 274)
        Me.ContentPanel.ResumeLayout(False)
        Me.ContentPanel.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ContentPanel As Grasshopper.GUI.GH_DoubleBufferedPanel
    Friend WithEvents MessageList As System.Windows.Forms.TextBox
    Friend WithEvents FeatureList As System.Windows.Forms.TextBox
    Friend WithEvents BugFixList As System.Windows.Forms.TextBox
    Friend WithEvents VersionText As System.Windows.Forms.Label

End Class
End Namespace
