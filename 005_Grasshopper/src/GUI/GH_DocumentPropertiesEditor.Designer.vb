Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_DocumentPropertiesEditor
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GH_DocumentPropertiesEditor))
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.tblProperties = New System.Windows.Forms.TableLayoutPanel()
        Me.lblGHPlayer = New System.Windows.Forms.Label()
        Me.blProjectName = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.lblRevisions = New System.Windows.Forms.Label()
        Me.txtProjectName = New System.Windows.Forms.TextBox()
        Me.txtDate = New System.Windows.Forms.TextBox()
        Me.txtCopyright = New System.Windows.Forms.TextBox()
        Me.txtDescription = New System.Windows.Forms.TextBox()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.lstRevisions = New System.Windows.Forms.ListBox()
        Me.txtRevisionTag = New System.Windows.Forms.TextBox()
        Me.btnAddRevision = New System.Windows.Forms.Button()
        Me._iconLabel = New System.Windows.Forms.Label()
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me._iconSetButton = New System.Windows.Forms.Button()
        Me._iconDeleteButton = New System.Windows.Forms.Button()
        Me._iconPreview = New System.Windows.Forms.PictureBox()
        Me.lblDate = New System.Windows.Forms.Label()
        Me.chkBoxKeepOpen = New System.Windows.Forms.CheckBox()
        Me.lblProjectDate = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.Panel1.SuspendLayout()
        Me.tblProperties.SuspendLayout()
        Me.Panel2.SuspendLayout()
        Me.Panel3.SuspendLayout()
        CType(Me._iconPreview, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Panel1
        '
        Me.Panel1.Controls.Add(Me.btnOK)
        Me.Panel1.Controls.Add(Me.btnCancel)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.Panel1.Location = New System.Drawing.Point(3, 343)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.Panel1.Size = New System.Drawing.Size(342, 32)
        Me.Panel1.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(182, 8)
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
        Me.btnCancel.Location = New System.Drawing.Point(262, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'tblProperties
        '
        Me.tblProperties.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tblProperties.ColumnCount = 2
        Me.tblProperties.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 95.0!))
        Me.tblProperties.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblProperties.Controls.Add(Me.lblGHPlayer, 0, 6)
        Me.tblProperties.Controls.Add(Me.blProjectName, 0, 1)
        Me.tblProperties.Controls.Add(Me.Label1, 0, 3)
        Me.tblProperties.Controls.Add(Me.Label2, 0, 4)
        Me.tblProperties.Controls.Add(Me.lblRevisions, 0, 5)
        Me.tblProperties.Controls.Add(Me.txtProjectName, 1, 1)
        Me.tblProperties.Controls.Add(Me.txtDate, 1, 2)
        Me.tblProperties.Controls.Add(Me.txtCopyright, 1, 3)
        Me.tblProperties.Controls.Add(Me.txtDescription, 1, 4)
        Me.tblProperties.Controls.Add(Me.Panel2, 1, 5)
        Me.tblProperties.Controls.Add(Me._iconLabel)
        Me.tblProperties.Controls.Add(Me.Panel3, 1, 0)
        Me.tblProperties.Controls.Add(Me.lblDate, 0, 2)
        Me.tblProperties.Controls.Add(Me.chkBoxKeepOpen, 1, 6)
        Me.tblProperties.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblProperties.Location = New System.Drawing.Point(3, 3)
        Me.tblProperties.Name = "tblProperties"
        Me.tblProperties.RowCount = 7
        Me.tblProperties.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 40.0!))
        Me.tblProperties.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblProperties.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblProperties.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblProperties.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 100.0!))
        Me.tblProperties.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblProperties.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.tblProperties.Size = New System.Drawing.Size(342, 340)
        Me.tblProperties.TabIndex = 1
        '
        'lblGHPlayer
        '
        Me.lblGHPlayer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblGHPlayer.Location = New System.Drawing.Point(5, 314)
        Me.lblGHPlayer.Name = "lblGHPlayer"
        Me.lblGHPlayer.Size = New System.Drawing.Size(89, 24)
        Me.lblGHPlayer.TabIndex = 13
        Me.lblGHPlayer.Text = "GH Player"
        Me.lblGHPlayer.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'blProjectName
        '
        Me.blProjectName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.blProjectName.Location = New System.Drawing.Point(5, 44)
        Me.blProjectName.Name = "blProjectName"
        Me.blProjectName.Size = New System.Drawing.Size(89, 20)
        Me.blProjectName.TabIndex = 0
        Me.blProjectName.Text = "Name"
        Me.blProjectName.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label1
        '
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.Location = New System.Drawing.Point(5, 88)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(89, 20)
        Me.Label1.TabIndex = 4
        Me.Label1.Text = "Copyright"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label2.Location = New System.Drawing.Point(5, 110)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(89, 100)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Description"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblRevisions
        '
        Me.lblRevisions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblRevisions.Location = New System.Drawing.Point(5, 212)
        Me.lblRevisions.Name = "lblRevisions"
        Me.lblRevisions.Size = New System.Drawing.Size(89, 100)
        Me.lblRevisions.TabIndex = 9
        Me.lblRevisions.Text = "Revisions"
        Me.lblRevisions.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtProjectName
        '
        Me.txtProjectName.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtProjectName.Location = New System.Drawing.Point(99, 44)
        Me.txtProjectName.Margin = New System.Windows.Forms.Padding(0)
        Me.txtProjectName.Name = "txtProjectName"
        Me.txtProjectName.ReadOnly = True
        Me.txtProjectName.Size = New System.Drawing.Size(241, 20)
        Me.txtProjectName.TabIndex = 1
        '
        'txtDate
        '
        Me.txtDate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtDate.Location = New System.Drawing.Point(99, 66)
        Me.txtDate.Margin = New System.Windows.Forms.Padding(0)
        Me.txtDate.Name = "txtDate"
        Me.txtDate.ReadOnly = True
        Me.txtDate.Size = New System.Drawing.Size(241, 20)
        Me.txtDate.TabIndex = 8
        '
        'txtCopyright
        '
        Me.txtCopyright.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtCopyright.Location = New System.Drawing.Point(99, 88)
        Me.txtCopyright.Margin = New System.Windows.Forms.Padding(0)
        Me.txtCopyright.Multiline = True
        Me.txtCopyright.Name = "txtCopyright"
        Me.txtCopyright.Size = New System.Drawing.Size(241, 20)
        Me.txtCopyright.TabIndex = 5
        '
        'txtDescription
        '
        Me.txtDescription.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtDescription.Location = New System.Drawing.Point(99, 110)
        Me.txtDescription.Margin = New System.Windows.Forms.Padding(0)
        Me.txtDescription.Multiline = True
        Me.txtDescription.Name = "txtDescription"
        Me.txtDescription.Size = New System.Drawing.Size(241, 100)
        Me.txtDescription.TabIndex = 7
        '
        'Panel2
        '
        Me.Panel2.Controls.Add(Me.lstRevisions)
        Me.Panel2.Controls.Add(Me.txtRevisionTag)
        Me.Panel2.Controls.Add(Me.btnAddRevision)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel2.Location = New System.Drawing.Point(99, 212)
        Me.Panel2.Margin = New System.Windows.Forms.Padding(0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(241, 100)
        Me.Panel2.TabIndex = 10
        '
        'lstRevisions
        '
        Me.lstRevisions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstRevisions.FormattingEnabled = True
        Me.lstRevisions.IntegralHeight = False
        Me.lstRevisions.Location = New System.Drawing.Point(0, 0)
        Me.lstRevisions.Name = "lstRevisions"
        Me.lstRevisions.ScrollAlwaysVisible = True
        Me.lstRevisions.Size = New System.Drawing.Size(241, 39)
        Me.lstRevisions.TabIndex = 11
        '
        'txtRevisionTag
        '
        Me.txtRevisionTag.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.txtRevisionTag.Location = New System.Drawing.Point(0, 39)
        Me.txtRevisionTag.Margin = New System.Windows.Forms.Padding(0)
        Me.txtRevisionTag.Multiline = True
        Me.txtRevisionTag.Name = "txtRevisionTag"
        Me.txtRevisionTag.ReadOnly = True
        Me.txtRevisionTag.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtRevisionTag.Size = New System.Drawing.Size(241, 38)
        Me.txtRevisionTag.TabIndex = 11
        '
        'btnAddRevision
        '
        Me.btnAddRevision.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnAddRevision.Location = New System.Drawing.Point(0, 77)
        Me.btnAddRevision.Name = "btnAddRevision"
        Me.btnAddRevision.Size = New System.Drawing.Size(241, 23)
        Me.btnAddRevision.TabIndex = 12
        Me.btnAddRevision.Text = "Add Revision…"
        Me.btnAddRevision.UseVisualStyleBackColor = True
        '
        '_iconLabel
        '
        Me._iconLabel.AutoSize = True
        Me._iconLabel.Dock = System.Windows.Forms.DockStyle.Fill
        Me._iconLabel.Location = New System.Drawing.Point(4, 2)
        Me._iconLabel.Margin = New System.Windows.Forms.Padding(2, 0, 2, 0)
        Me._iconLabel.Name = "_iconLabel"
        Me._iconLabel.Size = New System.Drawing.Size(91, 40)
        Me._iconLabel.TabIndex = 11
        Me._iconLabel.Text = "Icon"
        Me._iconLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me._iconSetButton)
        Me.Panel3.Controls.Add(Me._iconDeleteButton)
        Me.Panel3.Controls.Add(Me._iconPreview)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(101, 4)
        Me.Panel3.Margin = New System.Windows.Forms.Padding(2)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(237, 36)
        Me.Panel3.TabIndex = 12
        '
        '_iconSetButton
        '
        Me._iconSetButton.Location = New System.Drawing.Point(50, 11)
        Me._iconSetButton.Margin = New System.Windows.Forms.Padding(2)
        Me._iconSetButton.Name = "_iconSetButton"
        Me._iconSetButton.Size = New System.Drawing.Size(67, 23)
        Me._iconSetButton.TabIndex = 3
        Me._iconSetButton.Text = "Set Icon..."
        Me.ToolTip1.SetToolTip(Me._iconSetButton, "Assign icon for this file")
        Me._iconSetButton.UseVisualStyleBackColor = True
        '
        '_iconDeleteButton
        '
        Me._iconDeleteButton.Image = My.Resources.Res_MainMenu.Delete_20x20
        Me._iconDeleteButton.Location = New System.Drawing.Point(120, 11)
        Me._iconDeleteButton.Margin = New System.Windows.Forms.Padding(2)
        Me._iconDeleteButton.Name = "_iconDeleteButton"
        Me._iconDeleteButton.Size = New System.Drawing.Size(22, 23)
        Me._iconDeleteButton.TabIndex = 2
        Me.ToolTip1.SetToolTip(Me._iconDeleteButton, "Clear icon for this file")
        Me._iconDeleteButton.UseVisualStyleBackColor = True
        '
        '_iconPreview
        '
        Me._iconPreview.Location = New System.Drawing.Point(2, 1)
        Me._iconPreview.Margin = New System.Windows.Forms.Padding(2)
        Me._iconPreview.Name = "_iconPreview"
        Me._iconPreview.Size = New System.Drawing.Size(32, 33)
        Me._iconPreview.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me._iconPreview.TabIndex = 0
        Me._iconPreview.TabStop = False
        '
        'lblDate
        '
        Me.lblDate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblDate.Location = New System.Drawing.Point(5, 66)
        Me.lblDate.Name = "lblDate"
        Me.lblDate.Padding = New System.Windows.Forms.Padding(0, 3, 0, 0)
        Me.lblDate.Size = New System.Drawing.Size(89, 20)
        Me.lblDate.TabIndex = 17
        Me.lblDate.Text = "Date"
        '
        'chkBoxKeepOpen
        '
        Me.chkBoxKeepOpen.AutoSize = True
        Me.chkBoxKeepOpen.Location = New System.Drawing.Point(102, 317)
        Me.chkBoxKeepOpen.Name = "chkBoxKeepOpen"
        Me.chkBoxKeepOpen.Size = New System.Drawing.Size(202, 17)
        Me.chkBoxKeepOpen.TabIndex = 18
        Me.chkBoxKeepOpen.Text = "Keep open after command completes"
        Me.chkBoxKeepOpen.UseVisualStyleBackColor = True
        '
        'lblProjectDate
        '
        Me.lblProjectDate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblProjectDate.Location = New System.Drawing.Point(5, 24)
        Me.lblProjectDate.Name = "lblProjectDate"
        Me.lblProjectDate.Size = New System.Drawing.Size(74, 20)
        Me.lblProjectDate.TabIndex = 2
        Me.lblProjectDate.Text = "Date"
        Me.lblProjectDate.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'GH_DocumentPropertiesEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(348, 378)
        Me.Controls.Add(Me.tblProperties)
        Me.Controls.Add(Me.Panel1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(295, 385)
        Me.Name = "GH_DocumentPropertiesEditor"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "<title>"
        Me.Panel1.ResumeLayout(False)
        Me.tblProperties.ResumeLayout(False)
        Me.tblProperties.PerformLayout()
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        CType(Me._iconPreview, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents tblProperties As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents blProjectName As System.Windows.Forms.Label
    Friend WithEvents txtProjectName As System.Windows.Forms.TextBox
    Friend WithEvents lblProjectDate As System.Windows.Forms.Label
    Friend WithEvents txtCopyright As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtDescription As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtDate As System.Windows.Forms.TextBox
    Friend WithEvents lblRevisions As System.Windows.Forms.Label
    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents lstRevisions As System.Windows.Forms.ListBox
    Friend WithEvents btnAddRevision As System.Windows.Forms.Button
    Friend WithEvents txtRevisionTag As System.Windows.Forms.TextBox
    Friend WithEvents _iconLabel As System.Windows.Forms.Label
    Friend WithEvents Panel3 As System.Windows.Forms.Panel
    Friend WithEvents _iconSetButton As System.Windows.Forms.Button
    Friend WithEvents _iconDeleteButton As System.Windows.Forms.Button
    Friend WithEvents _iconPreview As System.Windows.Forms.PictureBox
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents lblDate As System.Windows.Forms.Label
    Friend WithEvents lblGHPlayer As System.Windows.Forms.Label
    Friend WithEvents chkBoxKeepOpen As System.Windows.Forms.CheckBox
End Class
End Namespace
