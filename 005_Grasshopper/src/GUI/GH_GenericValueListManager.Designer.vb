Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_GenericValueListManager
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
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.propGrid = New System.Windows.Forms.PropertyGrid()
        Me.splPanels = New System.Windows.Forms.SplitContainer()
        Me.ListEditor = New Grasshopper.GUI.GH_MultilineStringEditor()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.btnNewItem = New System.Windows.Forms.ToolStripButton()
        Me.btnDeleteSelection = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnMoveUp = New System.Windows.Forms.ToolStripButton()
        Me.btnMoveDown = New System.Windows.Forms.ToolStripButton()
        Me.pnlSep = New System.Windows.Forms.Panel()
        Me.pnlInfo = New System.Windows.Forms.TableLayoutPanel()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.lblErrorIcon = New System.Windows.Forms.Label()
        Me.lblWarningIcon = New System.Windows.Forms.Label()
        Me.pnlButtons.SuspendLayout()
        Me.splPanels.Panel1.SuspendLayout()
        Me.splPanels.Panel2.SuspendLayout()
        Me.splPanels.SuspendLayout()
        Me.ToolStrip1.SuspendLayout()
        Me.pnlInfo.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnOK)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(5, 449)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.pnlButtons.Size = New System.Drawing.Size(507, 32)
        Me.pnlButtons.TabIndex = 0
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(347, 8)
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
        Me.btnCancel.Location = New System.Drawing.Point(427, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'propGrid
        '
        Me.propGrid.Dock = System.Windows.Forms.DockStyle.Fill
        Me.propGrid.Location = New System.Drawing.Point(0, 0)
        Me.propGrid.Margin = New System.Windows.Forms.Padding(0)
        Me.propGrid.Name = "propGrid"
        Me.propGrid.Size = New System.Drawing.Size(283, 444)
        Me.propGrid.TabIndex = 3
        Me.propGrid.ToolbarVisible = False
        '
        'splPanels
        '
        Me.splPanels.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splPanels.Location = New System.Drawing.Point(5, 5)
        Me.splPanels.Margin = New System.Windows.Forms.Padding(0)
        Me.splPanels.Name = "splPanels"
        '
        'splPanels.Panel1
        '
        Me.splPanels.Panel1.Controls.Add(Me.ListEditor)
        Me.splPanels.Panel1.Controls.Add(Me.ToolStrip1)
        Me.splPanels.Panel1.Controls.Add(Me.pnlSep)
        Me.splPanels.Panel1.Controls.Add(Me.pnlInfo)
        '
        'splPanels.Panel2
        '
        Me.splPanels.Panel2.Controls.Add(Me.propGrid)
        Me.splPanels.Size = New System.Drawing.Size(507, 444)
        Me.splPanels.SplitterDistance = 216
        Me.splPanels.SplitterWidth = 8
        Me.splPanels.TabIndex = 5
        '
        'ListEditor
        '
        Me.ListEditor.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.ListEditor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListEditor.Location = New System.Drawing.Point(0, 27)
        Me.ListEditor.Margin = New System.Windows.Forms.Padding(0)
        Me.ListEditor.Name = "ListEditor"
        Me.ListEditor.SelectedIndex = 0
        Me.ListEditor.Size = New System.Drawing.Size(216, 353)
        Me.ListEditor.TabIndex = 4
        '
        'ToolStrip1
        '
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnNewItem, Me.btnDeleteSelection, Me.ToolStripSeparator1, Me.btnMoveUp, Me.btnMoveDown})
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System
        Me.ToolStrip1.Size = New System.Drawing.Size(216, 27)
        Me.ToolStrip1.TabIndex = 7
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'btnNewItem
        '
        Me.btnNewItem.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnNewItem.Image = My.Resources.Res_GUI.Open_Toolbar_Active_20x20
        Me.btnNewItem.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnNewItem.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnNewItem.Name = "btnNewItem"
        Me.btnNewItem.Size = New System.Drawing.Size(24, 24)
        Me.btnNewItem.Text = "New item"
        '
        'btnDeleteSelection
        '
        Me.btnDeleteSelection.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnDeleteSelection.Image = My.Resources.Res_GUI.Close_Toolbar_Active_20x20
        Me.btnDeleteSelection.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnDeleteSelection.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnDeleteSelection.Name = "btnDeleteSelection"
        Me.btnDeleteSelection.Size = New System.Drawing.Size(24, 24)
        Me.btnDeleteSelection.Text = "Delete selection"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(6, 27)
        '
        'btnMoveUp
        '
        Me.btnMoveUp.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnMoveUp.Image = My.Resources.Res_MainMenu.Arrange_MoveUp_16x16
        Me.btnMoveUp.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnMoveUp.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnMoveUp.Name = "btnMoveUp"
        Me.btnMoveUp.Size = New System.Drawing.Size(23, 24)
        Me.btnMoveUp.Text = "Move up"
        '
        'btnMoveDown
        '
        Me.btnMoveDown.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.btnMoveDown.Image = My.Resources.Res_MainMenu.Arrange_MoveDown_16x16
        Me.btnMoveDown.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.btnMoveDown.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.btnMoveDown.Name = "btnMoveDown"
        Me.btnMoveDown.Size = New System.Drawing.Size(23, 24)
        Me.btnMoveDown.Text = "Move down"
        '
        'pnlSep
        '
        Me.pnlSep.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlSep.Location = New System.Drawing.Point(0, 380)
        Me.pnlSep.Name = "pnlSep"
        Me.pnlSep.Size = New System.Drawing.Size(216, 5)
        Me.pnlSep.TabIndex = 6
        '
        'pnlInfo
        '
        Me.pnlInfo.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.[Single]
        Me.pnlInfo.ColumnCount = 2
        Me.pnlInfo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 24.0!))
        Me.pnlInfo.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pnlInfo.Controls.Add(Me.Label1, 1, 0)
        Me.pnlInfo.Controls.Add(Me.lblErrorIcon, 0, 1)
        Me.pnlInfo.Controls.Add(Me.lblWarningIcon, 0, 0)
        Me.pnlInfo.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlInfo.Location = New System.Drawing.Point(0, 385)
        Me.pnlInfo.Name = "pnlInfo"
        Me.pnlInfo.RowCount = 2
        Me.pnlInfo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.pnlInfo.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 27.0!))
        Me.pnlInfo.Size = New System.Drawing.Size(216, 59)
        Me.pnlInfo.TabIndex = 5
        '
        'Label1
        '
        Me.Label1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Label1.ForeColor = System.Drawing.SystemColors.ControlDarkDark
        Me.Label1.ImageAlign = System.Drawing.ContentAlignment.TopLeft
        Me.Label1.Location = New System.Drawing.Point(26, 1)
        Me.Label1.Margin = New System.Windows.Forms.Padding(0)
        Me.Label1.Name = "Label1"
        Me.pnlInfo.SetRowSpan(Me.Label1, 2)
        Me.Label1.Size = New System.Drawing.Size(189, 57)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Items with warning or error icons will not be included in the final collection be" & _
            "cause they do not represent valid values."
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblErrorIcon
        '
        Me.lblErrorIcon.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblErrorIcon.Image = My.Resources.Res_SignalIcons.Error_12x12
        Me.lblErrorIcon.Location = New System.Drawing.Point(1, 31)
        Me.lblErrorIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.lblErrorIcon.Name = "lblErrorIcon"
        Me.lblErrorIcon.Size = New System.Drawing.Size(24, 27)
        Me.lblErrorIcon.TabIndex = 1
        '
        'lblWarningIcon
        '
        Me.lblWarningIcon.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblWarningIcon.Image = My.Resources.Res_SignalIcons.Warning_12x12
        Me.lblWarningIcon.Location = New System.Drawing.Point(1, 1)
        Me.lblWarningIcon.Margin = New System.Windows.Forms.Padding(0)
        Me.lblWarningIcon.Name = "lblWarningIcon"
        Me.lblWarningIcon.Size = New System.Drawing.Size(24, 29)
        Me.lblWarningIcon.TabIndex = 0
        '
        'GH_GenericValueListManager
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(517, 486)
        Me.Controls.Add(Me.splPanels)
        Me.Controls.Add(Me.pnlButtons)
        Me.HelpButton = True
        Me.KeyPreview = True
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(300, 200)
        Me.Name = "GH_GenericValueListManager"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "GenericValueInterface"
        Me.pnlButtons.ResumeLayout(False)
        Me.splPanels.Panel1.ResumeLayout(False)
        Me.splPanels.Panel1.PerformLayout()
        Me.splPanels.Panel2.ResumeLayout(False)
        Me.splPanels.ResumeLayout(False)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.pnlInfo.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents propGrid As System.Windows.Forms.PropertyGrid
    Friend WithEvents ListEditor As Grasshopper.GUI.GH_MultilineStringEditor
    Friend WithEvents splPanels As System.Windows.Forms.SplitContainer
    Friend WithEvents pnlInfo As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnlSep As System.Windows.Forms.Panel
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents lblWarningIcon As System.Windows.Forms.Label
    Friend WithEvents lblErrorIcon As System.Windows.Forms.Label
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents btnNewItem As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnDeleteSelection As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnMoveUp As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnMoveDown As System.Windows.Forms.ToolStripButton

End Class
End Namespace
