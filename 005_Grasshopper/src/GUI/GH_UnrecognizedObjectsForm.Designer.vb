Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_UnrecognizedObjectsForm
  Inherits System.Windows.Forms.Form

  'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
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

  'Richiesto da Progettazione Windows Form
  Private components As System.ComponentModel.IContainer

  'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
  'Può essere modificata in Progettazione Windows Form.  
  'Non modificarla nell'editor del codice.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Me.components = New System.ComponentModel.Container()
    Me.LayoutTable = New System.Windows.Forms.TableLayoutPanel()
    Me.InfoLabel = New System.Windows.Forms.Label()
    Me.ButtonPanel = New System.Windows.Forms.Panel()
    Me.DownloadButton = New System.Windows.Forms.Button()
    Me.CloseButton = New System.Windows.Forms.Button()
    Me.ListView = New System.Windows.Forms.ListView()
    Me.ColumnObject = New System.Windows.Forms.ColumnHeader()
    Me.ColumnLibrary = New System.Windows.Forms.ColumnHeader()
    Me.ColumnVersion = New System.Windows.Forms.ColumnHeader()
    Me.ColumnAuthor = New System.Windows.Forms.ColumnHeader()
    Me.DownloadButtonToolTip = New System.Windows.Forms.ToolTip(Me.components)
    Me.LayoutTable.SuspendLayout()
    Me.ButtonPanel.SuspendLayout()
    Me.SuspendLayout()
    '
    'LayoutTable
    '
    Me.LayoutTable.ColumnCount = 1
    Me.LayoutTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.LayoutTable.Controls.Add(Me.InfoLabel, 0, 0)
    Me.LayoutTable.Controls.Add(Me.ButtonPanel, 0, 2)
    Me.LayoutTable.Controls.Add(Me.ListView, 0, 1)
    Me.LayoutTable.Dock = System.Windows.Forms.DockStyle.Fill
    Me.LayoutTable.Location = New System.Drawing.Point(0, 0)
    Me.LayoutTable.Name = "LayoutTable"
    Me.LayoutTable.RowCount = 3
    Me.LayoutTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
    Me.LayoutTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.LayoutTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 32.0!))
    Me.LayoutTable.Size = New System.Drawing.Size(611, 366)
    Me.LayoutTable.TabIndex = 0
    '
    'InfoLabel
    '
    Me.InfoLabel.AutoSize = True
    Me.InfoLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.InfoLabel.Location = New System.Drawing.Point(8, 8)
    Me.InfoLabel.Margin = New System.Windows.Forms.Padding(8)
    Me.InfoLabel.Name = "InfoLabel"
    Me.InfoLabel.Size = New System.Drawing.Size(595, 64)
    Me.InfoLabel.TabIndex = 0
    Me.InfoLabel.Text = "..."
    Me.InfoLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
    '
    'ButtonPanel
    '
    Me.ButtonPanel.Controls.Add(Me.DownloadButton)
    Me.ButtonPanel.Controls.Add(Me.CloseButton)
    Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ButtonPanel.Location = New System.Drawing.Point(0, 334)
    Me.ButtonPanel.Margin = New System.Windows.Forms.Padding(0)
    Me.ButtonPanel.Name = "ButtonPanel"
    Me.ButtonPanel.Padding = New System.Windows.Forms.Padding(0, 1, 5, 5)
    Me.ButtonPanel.Size = New System.Drawing.Size(611, 32)
    Me.ButtonPanel.TabIndex = 1
    '
    'DownloadButton
    '
    Me.DownloadButton.AutoSize = True
    Me.DownloadButton.Dock = System.Windows.Forms.DockStyle.Right
    Me.DownloadButton.Location = New System.Drawing.Point(410, 1)
    Me.DownloadButton.Name = "DownloadButton"
    Me.DownloadButton.Size = New System.Drawing.Size(116, 26)
    Me.DownloadButton.TabIndex = 1
    Me.DownloadButton.Text = "Download and Install"
    Me.DownloadButtonToolTip.SetToolTip(Me.DownloadButton, "Attempt to install missing plug-ins with the Package Manager")
    Me.DownloadButton.UseVisualStyleBackColor = True
    '
    'CloseButton
    '
    Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.OK
    Me.CloseButton.Dock = System.Windows.Forms.DockStyle.Right
    Me.CloseButton.Location = New System.Drawing.Point(526, 1)
    Me.CloseButton.Name = "CloseButton"
    Me.CloseButton.Size = New System.Drawing.Size(80, 26)
    Me.CloseButton.TabIndex = 0
    Me.CloseButton.Text = "Close"
    Me.CloseButton.UseVisualStyleBackColor = True
    '
    'ListView
    '
    Me.ListView.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnObject, Me.ColumnLibrary, Me.ColumnVersion, Me.ColumnAuthor})
    Me.ListView.Dock = System.Windows.Forms.DockStyle.Fill
    Me.ListView.GridLines = True
    Me.ListView.Location = New System.Drawing.Point(5, 80)
    Me.ListView.Margin = New System.Windows.Forms.Padding(5, 0, 5, 3)
    Me.ListView.Name = "ListView"
    Me.ListView.ShowGroups = False
    Me.ListView.Size = New System.Drawing.Size(601, 251)
    Me.ListView.TabIndex = 2
    Me.ListView.UseCompatibleStateImageBehavior = False
    Me.ListView.View = System.Windows.Forms.View.Details
    '
    'ColumnObject
    '
    Me.ColumnObject.Text = "Object"
    Me.ColumnObject.Width = 250
    '
    'ColumnLibrary
    '
    Me.ColumnLibrary.Text = "Plug-in"
    Me.ColumnLibrary.Width = 250
    '
    'ColumnVersion
    '
    Me.ColumnVersion.Text = "Version"
    Me.ColumnVersion.Width = 175
    '
    'ColumnAuthor
    '
    Me.ColumnAuthor.Text = "Author"
    Me.ColumnAuthor.Width = 300
    '
    'GH_UnrecognizedObjectsForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(611, 366)
    Me.Controls.Add(Me.LayoutTable)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
    Me.Name = "GH_UnrecognizedObjectsForm"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Unrecognized Objects"
    Me.LayoutTable.ResumeLayout(False)
    Me.LayoutTable.PerformLayout()
    Me.ButtonPanel.ResumeLayout(False)
    Me.ButtonPanel.PerformLayout()
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents LayoutTable As TableLayoutPanel
  Friend WithEvents InfoLabel As Label
  Friend WithEvents ButtonPanel As Panel
  Friend WithEvents CloseButton As Button
  Friend WithEvents ListView As ListView
  Friend WithEvents ColumnObject As ColumnHeader
  Friend WithEvents ColumnLibrary As ColumnHeader
  Friend WithEvents ColumnVersion As ColumnHeader
  Friend WithEvents ColumnAuthor As ColumnHeader
  Friend WithEvents DownloadButton As Button
  Friend WithEvents DownloadButtonToolTip As ToolTip
End Class
End Namespace
