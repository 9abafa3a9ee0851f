Namespace Grasshopper.GUI
  <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
  Partial Class GH_ExternalFileConflictDialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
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
      LayoutPanel = New TableLayoutPanel()
      Separator = New GH_VerticalSeparator()
      FileA = New GH_ExternalFilePanel()
      FileB = New GH_ExternalFilePanel()
      InfoLabel = New Label()
      LayoutPanel.SuspendLayout()
      Me.SuspendLayout()
      ' 
      ' LayoutPanel
      ' 
      LayoutPanel.ColumnCount = 3
      LayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
      LayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Absolute, 20F))
      LayoutPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 50F))
      LayoutPanel.Controls.Add(Separator, 1, 0)
      LayoutPanel.Controls.Add(FileA, 0, 0)
      LayoutPanel.Controls.Add(FileB, 2, 0)
      LayoutPanel.Dock = DockStyle.Bottom
      LayoutPanel.Location = New Point(3, 108)
      LayoutPanel.Name = "LayoutPanel"
      LayoutPanel.RowCount = 1
      LayoutPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100F))
      LayoutPanel.Size = New Size(524, 168)
      LayoutPanel.TabIndex = 0
      ' 
      ' Separator
      ' 
      Separator.Dock = DockStyle.Fill
      Separator.Location = New Point(252, 0)
      Separator.Margin = New Padding(0)
      Separator.Name = "Separator"
      Separator.Size = New Size(20, 168)
      Separator.TabIndex = 0
      ' 
      ' FileA
      ' 
      FileA.Dock = DockStyle.Fill
      FileA.File = Nothing
      FileA.Location = New Point(0, 0)
      FileA.Margin = New Padding(0)
      FileA.Name = "FileA"
      FileA.Size = New Size(252, 168)
      FileA.TabIndex = 1
      ' 
      ' FileB
      ' 
      FileB.Dock = DockStyle.Fill
      FileB.File = Nothing
      FileB.Location = New Point(272, 0)
      FileB.Margin = New Padding(0)
      FileB.Name = "FileB"
      FileB.Size = New Size(252, 168)
      FileB.TabIndex = 2
      ' 
      ' InfoLabel
      ' 
      InfoLabel.Dock = DockStyle.Fill
      InfoLabel.Location = New Point(3, 3)
      InfoLabel.Name = "InfoLabel"
      InfoLabel.Size = New Size(524, 105)
      InfoLabel.TabIndex = 1
      InfoLabel.Text = "<info></info>"
      InfoLabel.TextAlign = ContentAlignment.MiddleLeft
      ' 
      ' GH_ExternalFileConflictDialog
      ' 
      AutoScaleDimensions = New SizeF(6F, 13F)
      AutoScaleMode = AutoScaleMode.Font
      ClientSize = New Size(530, 279)
      ControlBox = False
      Controls.Add(InfoLabel)
      Controls.Add(LayoutPanel)
      FormBorderStyle = FormBorderStyle.SizableToolWindow
      MinimumSize = New Size(420, 300)
      Name = "GH_ExternalFileConflictDialog"
      Padding = New Padding(3)
      ShowIcon = False
      ShowInTaskbar = False
      SizeGripStyle = SizeGripStyle.Hide
      StartPosition = FormStartPosition.Manual
      Text = "File Conflict"
      LayoutPanel.ResumeLayout(False)
      Me.ResumeLayout(False)
    End Sub
    Friend WithEvents LayoutPanel As TableLayoutPanel
    Friend WithEvents Separator As GH_VerticalSeparator
    Public WithEvents InfoLabel As Label
    Friend WithEvents FileA As GH_ExternalFilePanel
    Friend WithEvents FileB As GH_ExternalFilePanel
  End Class
End Namespace
