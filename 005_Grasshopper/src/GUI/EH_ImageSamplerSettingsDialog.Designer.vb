Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EH_ImageSamplerSettingsDialog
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
        Me.components = New System.ComponentModel.Container
        Me.pnlButtons = New System.Windows.Forms.Panel
        Me.btnPreview = New System.Windows.Forms.Button
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.cntSplit = New System.Windows.Forms.SplitContainer
        Me.pnlImage = New EH_DoubleBufferedPanel
        Me.tblControls = New System.Windows.Forms.TableLayoutPanel
        Me.lblChannel = New System.Windows.Forms.Label
        Me.lblPath = New System.Windows.Forms.Label
        Me.chkAutoUpdate = New System.Windows.Forms.CheckBox
        Me.lblWrap = New System.Windows.Forms.Label
        Me.txtYDomain = New System.Windows.Forms.TextBox
        Me.lblYDomain = New System.Windows.Forms.Label
        Me.lblXDomain = New System.Windows.Forms.Label
        Me.txtXDomain = New System.Windows.Forms.TextBox
        Me.cmbTiling = New System.Windows.Forms.ComboBox
        Me.chkInterpolate = New System.Windows.Forms.CheckBox
        Me.brwPath = New EH_FolderPathBrowser
        Me.tblFilters = New System.Windows.Forms.TableLayoutPanel
        Me.lblFilterVal = New System.Windows.Forms.Label
        Me.lblFilterSat = New System.Windows.Forms.Label
        Me.lblFilterHue = New System.Windows.Forms.Label
        Me.lblFilterAlpha = New System.Windows.Forms.Label
        Me.lblFilterBlue = New System.Windows.Forms.Label
        Me.lblFilterGreen = New System.Windows.Forms.Label
        Me.lblFilterRed = New System.Windows.Forms.Label
        Me.lblFilterCol = New System.Windows.Forms.Label
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.pnlButtons.SuspendLayout()
        Me.cntSplit.Panel1.SuspendLayout()
        Me.cntSplit.Panel2.SuspendLayout()
        Me.cntSplit.SuspendLayout()
        Me.tblControls.SuspendLayout()
        Me.tblFilters.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnPreview)
        Me.pnlButtons.Controls.Add(Me.btnOK)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(5, 236)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.pnlButtons.Size = New System.Drawing.Size(482, 32)
        Me.pnlButtons.TabIndex = 0
        '
        'btnPreview
        '
        Me.btnPreview.Dock = System.Windows.Forms.DockStyle.Left
        Me.btnPreview.Location = New System.Drawing.Point(0, 8)
        Me.btnPreview.Name = "btnPreview"
        Me.btnPreview.Size = New System.Drawing.Size(80, 24)
        Me.btnPreview.TabIndex = 2
        Me.btnPreview.Text = "Preview"
        Me.btnPreview.UseVisualStyleBackColor = True
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(322, 8)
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
        Me.btnCancel.Location = New System.Drawing.Point(402, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'cntSplit
        '
        Me.cntSplit.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cntSplit.Location = New System.Drawing.Point(5, 5)
        Me.cntSplit.Name = "cntSplit"
        '
        'cntSplit.Panel1
        '
        Me.cntSplit.Panel1.Controls.Add(Me.pnlImage)
        Me.cntSplit.Panel1MinSize = 50
        '
        'cntSplit.Panel2
        '
        Me.cntSplit.Panel2.Controls.Add(Me.tblControls)
        Me.cntSplit.Panel2MinSize = 50
        Me.cntSplit.Size = New System.Drawing.Size(482, 231)
        Me.cntSplit.SplitterDistance = 229
        Me.cntSplit.TabIndex = 2
        '
        'pnlImage
        '
        Me.pnlImage.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlImage.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlImage.Location = New System.Drawing.Point(0, 0)
        Me.pnlImage.Name = "pnlImage"
        Me.pnlImage.Size = New System.Drawing.Size(229, 231)
        Me.pnlImage.TabIndex = 2
        '
        'tblControls
        '
        Me.tblControls.ColumnCount = 2
        Me.tblControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 70.0!))
        Me.tblControls.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblControls.Controls.Add(Me.lblChannel, 0, 3)
        Me.tblControls.Controls.Add(Me.lblPath, 0, 6)
        Me.tblControls.Controls.Add(Me.chkAutoUpdate, 1, 7)
        Me.tblControls.Controls.Add(Me.lblWrap, 0, 2)
        Me.tblControls.Controls.Add(Me.txtYDomain, 1, 1)
        Me.tblControls.Controls.Add(Me.lblYDomain, 0, 1)
        Me.tblControls.Controls.Add(Me.lblXDomain, 0, 0)
        Me.tblControls.Controls.Add(Me.txtXDomain, 1, 0)
        Me.tblControls.Controls.Add(Me.cmbTiling, 1, 2)
        Me.tblControls.Controls.Add(Me.chkInterpolate, 1, 4)
        Me.tblControls.Controls.Add(Me.brwPath, 1, 6)
        Me.tblControls.Controls.Add(Me.tblFilters, 1, 3)
        Me.tblControls.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblControls.Location = New System.Drawing.Point(0, 0)
        Me.tblControls.Margin = New System.Windows.Forms.Padding(0)
        Me.tblControls.Name = "tblControls"
        Me.tblControls.RowCount = 9
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
        Me.tblControls.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblControls.Size = New System.Drawing.Size(249, 231)
        Me.tblControls.TabIndex = 0
        '
        'lblChannel
        '
        Me.lblChannel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblChannel.Location = New System.Drawing.Point(5, 66)
        Me.lblChannel.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblChannel.Name = "lblChannel"
        Me.lblChannel.Size = New System.Drawing.Size(65, 22)
        Me.lblChannel.TabIndex = 10
        Me.lblChannel.Text = "Channel"
        Me.lblChannel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPath
        '
        Me.lblPath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblPath.Location = New System.Drawing.Point(5, 132)
        Me.lblPath.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblPath.Name = "lblPath"
        Me.lblPath.Size = New System.Drawing.Size(65, 22)
        Me.lblPath.TabIndex = 8
        Me.lblPath.Text = "File path"
        Me.lblPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'chkAutoUpdate
        '
        Me.chkAutoUpdate.AutoSize = True
        Me.chkAutoUpdate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkAutoUpdate.Location = New System.Drawing.Point(70, 154)
        Me.chkAutoUpdate.Margin = New System.Windows.Forms.Padding(0)
        Me.chkAutoUpdate.Name = "chkAutoUpdate"
        Me.chkAutoUpdate.Size = New System.Drawing.Size(179, 22)
        Me.chkAutoUpdate.TabIndex = 7
        Me.chkAutoUpdate.Text = "Auto-update"
        Me.chkAutoUpdate.UseVisualStyleBackColor = True
        '
        'lblWrap
        '
        Me.lblWrap.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblWrap.Location = New System.Drawing.Point(5, 44)
        Me.lblWrap.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblWrap.Name = "lblWrap"
        Me.lblWrap.Size = New System.Drawing.Size(65, 22)
        Me.lblWrap.TabIndex = 4
        Me.lblWrap.Text = "Tiling"
        Me.lblWrap.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtYDomain
        '
        Me.txtYDomain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtYDomain.Location = New System.Drawing.Point(70, 22)
        Me.txtYDomain.Margin = New System.Windows.Forms.Padding(0)
        Me.txtYDomain.Name = "txtYDomain"
        Me.txtYDomain.Size = New System.Drawing.Size(179, 20)
        Me.txtYDomain.TabIndex = 3
        Me.txtYDomain.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtYDomain.WordWrap = False
        '
        'lblYDomain
        '
        Me.lblYDomain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblYDomain.Location = New System.Drawing.Point(5, 22)
        Me.lblYDomain.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblYDomain.Name = "lblYDomain"
        Me.lblYDomain.Size = New System.Drawing.Size(65, 22)
        Me.lblYDomain.TabIndex = 2
        Me.lblYDomain.Text = "Y Domain"
        Me.lblYDomain.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblXDomain
        '
        Me.lblXDomain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblXDomain.Location = New System.Drawing.Point(5, 0)
        Me.lblXDomain.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblXDomain.Name = "lblXDomain"
        Me.lblXDomain.Size = New System.Drawing.Size(65, 22)
        Me.lblXDomain.TabIndex = 0
        Me.lblXDomain.Text = "X Domain"
        Me.lblXDomain.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtXDomain
        '
        Me.txtXDomain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtXDomain.Location = New System.Drawing.Point(70, 0)
        Me.txtXDomain.Margin = New System.Windows.Forms.Padding(0)
        Me.txtXDomain.Name = "txtXDomain"
        Me.txtXDomain.Size = New System.Drawing.Size(179, 20)
        Me.txtXDomain.TabIndex = 1
        Me.txtXDomain.TextAlign = System.Windows.Forms.HorizontalAlignment.Center
        Me.txtXDomain.WordWrap = False
        '
        'cmbTiling
        '
        Me.cmbTiling.Dock = System.Windows.Forms.DockStyle.Fill
        Me.cmbTiling.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTiling.FormattingEnabled = True
        Me.cmbTiling.Items.AddRange(New Object() {"Clamp", "Tile", "Flip"})
        Me.cmbTiling.Location = New System.Drawing.Point(70, 44)
        Me.cmbTiling.Margin = New System.Windows.Forms.Padding(0)
        Me.cmbTiling.Name = "cmbTiling"
        Me.cmbTiling.Size = New System.Drawing.Size(179, 21)
        Me.cmbTiling.TabIndex = 5
        '
        'chkInterpolate
        '
        Me.chkInterpolate.AutoSize = True
        Me.chkInterpolate.Dock = System.Windows.Forms.DockStyle.Fill
        Me.chkInterpolate.Location = New System.Drawing.Point(70, 88)
        Me.chkInterpolate.Margin = New System.Windows.Forms.Padding(0)
        Me.chkInterpolate.Name = "chkInterpolate"
        Me.chkInterpolate.Size = New System.Drawing.Size(179, 22)
        Me.chkInterpolate.TabIndex = 6
        Me.chkInterpolate.Text = "Interpolate"
        Me.chkInterpolate.UseVisualStyleBackColor = True
        '
        'brwPath
        '
        Me.brwPath.BackColor = System.Drawing.SystemColors.Window
        Me.brwPath.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.brwPath.BrowseText = "Set an image file path"
        Me.brwPath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.brwPath.Filter = Nothing
        Me.brwPath.Location = New System.Drawing.Point(70, 132)
        Me.brwPath.Margin = New System.Windows.Forms.Padding(0)
        Me.brwPath.Name = "brwPath"
        Me.brwPath.Path = ""
        Me.brwPath.Size = New System.Drawing.Size(179, 22)
        Me.brwPath.TabIndex = 9
        '
        'tblFilters
        '
        Me.tblFilters.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.[Single]
        Me.tblFilters.ColumnCount = 8
        Me.tblFilters.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tblFilters.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tblFilters.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tblFilters.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tblFilters.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tblFilters.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tblFilters.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tblFilters.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 12.5!))
        Me.tblFilters.Controls.Add(Me.lblFilterVal, 7, 0)
        Me.tblFilters.Controls.Add(Me.lblFilterSat, 6, 0)
        Me.tblFilters.Controls.Add(Me.lblFilterHue, 5, 0)
        Me.tblFilters.Controls.Add(Me.lblFilterAlpha, 4, 0)
        Me.tblFilters.Controls.Add(Me.lblFilterBlue, 3, 0)
        Me.tblFilters.Controls.Add(Me.lblFilterGreen, 2, 0)
        Me.tblFilters.Controls.Add(Me.lblFilterRed, 1, 0)
        Me.tblFilters.Controls.Add(Me.lblFilterCol, 0, 0)
        Me.tblFilters.Location = New System.Drawing.Point(70, 66)
        Me.tblFilters.Margin = New System.Windows.Forms.Padding(0)
        Me.tblFilters.Name = "tblFilters"
        Me.tblFilters.RowCount = 1
        Me.tblFilters.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblFilters.Size = New System.Drawing.Size(178, 22)
        Me.tblFilters.TabIndex = 11
        '
        'lblFilterVal
        '
        Me.lblFilterVal.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFilterVal.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblFilterVal.Image = My.Resources.Resources.SamplerFilter_VAL
        Me.lblFilterVal.Location = New System.Drawing.Point(155, 1)
        Me.lblFilterVal.Margin = New System.Windows.Forms.Padding(0)
        Me.lblFilterVal.Name = "lblFilterVal"
        Me.lblFilterVal.Size = New System.Drawing.Size(22, 20)
        Me.lblFilterVal.TabIndex = 7
        Me.ToolTip.SetToolTip(Me.lblFilterVal, "Colour brightness")
        '
        'lblFilterSat
        '
        Me.lblFilterSat.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFilterSat.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblFilterSat.Image = My.Resources.Resources.SamplerFilter_SAT
        Me.lblFilterSat.Location = New System.Drawing.Point(133, 1)
        Me.lblFilterSat.Margin = New System.Windows.Forms.Padding(0)
        Me.lblFilterSat.Name = "lblFilterSat"
        Me.lblFilterSat.Size = New System.Drawing.Size(21, 20)
        Me.lblFilterSat.TabIndex = 6
        Me.ToolTip.SetToolTip(Me.lblFilterSat, "Colour saturation")
        '
        'lblFilterHue
        '
        Me.lblFilterHue.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFilterHue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblFilterHue.Image = My.Resources.Resources.SamplerFilter_HUE
        Me.lblFilterHue.Location = New System.Drawing.Point(111, 1)
        Me.lblFilterHue.Margin = New System.Windows.Forms.Padding(0)
        Me.lblFilterHue.Name = "lblFilterHue"
        Me.lblFilterHue.Size = New System.Drawing.Size(21, 20)
        Me.lblFilterHue.TabIndex = 5
        Me.ToolTip.SetToolTip(Me.lblFilterHue, "Colour hue")
        '
        'lblFilterAlpha
        '
        Me.lblFilterAlpha.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFilterAlpha.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblFilterAlpha.Image = My.Resources.Resources.SamplerFilter_ALPHA
        Me.lblFilterAlpha.Location = New System.Drawing.Point(89, 1)
        Me.lblFilterAlpha.Margin = New System.Windows.Forms.Padding(0)
        Me.lblFilterAlpha.Name = "lblFilterAlpha"
        Me.lblFilterAlpha.Size = New System.Drawing.Size(21, 20)
        Me.lblFilterAlpha.TabIndex = 4
        Me.ToolTip.SetToolTip(Me.lblFilterAlpha, "Alpha channel")
        '
        'lblFilterBlue
        '
        Me.lblFilterBlue.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFilterBlue.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblFilterBlue.Image = My.Resources.Resources.SamplerFilter_BLUE
        Me.lblFilterBlue.Location = New System.Drawing.Point(67, 1)
        Me.lblFilterBlue.Margin = New System.Windows.Forms.Padding(0)
        Me.lblFilterBlue.Name = "lblFilterBlue"
        Me.lblFilterBlue.Size = New System.Drawing.Size(21, 20)
        Me.lblFilterBlue.TabIndex = 3
        Me.ToolTip.SetToolTip(Me.lblFilterBlue, "Blue channel")
        '
        'lblFilterGreen
        '
        Me.lblFilterGreen.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFilterGreen.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblFilterGreen.Image = My.Resources.Resources.SamplerFilter_GREEN
        Me.lblFilterGreen.Location = New System.Drawing.Point(45, 1)
        Me.lblFilterGreen.Margin = New System.Windows.Forms.Padding(0)
        Me.lblFilterGreen.Name = "lblFilterGreen"
        Me.lblFilterGreen.Size = New System.Drawing.Size(21, 20)
        Me.lblFilterGreen.TabIndex = 2
        Me.ToolTip.SetToolTip(Me.lblFilterGreen, "Green channel")
        '
        'lblFilterRed
        '
        Me.lblFilterRed.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFilterRed.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblFilterRed.Image = My.Resources.Resources.SamplerFilter_RED
        Me.lblFilterRed.Location = New System.Drawing.Point(23, 1)
        Me.lblFilterRed.Margin = New System.Windows.Forms.Padding(0)
        Me.lblFilterRed.Name = "lblFilterRed"
        Me.lblFilterRed.Size = New System.Drawing.Size(21, 20)
        Me.lblFilterRed.TabIndex = 1
        Me.ToolTip.SetToolTip(Me.lblFilterRed, "Red channel")
        '
        'lblFilterCol
        '
        Me.lblFilterCol.BackColor = System.Drawing.SystemColors.Window
        Me.lblFilterCol.Cursor = System.Windows.Forms.Cursors.Hand
        Me.lblFilterCol.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblFilterCol.Image = My.Resources.Resources.SamplerFilter_COL
        Me.lblFilterCol.Location = New System.Drawing.Point(1, 1)
        Me.lblFilterCol.Margin = New System.Windows.Forms.Padding(0)
        Me.lblFilterCol.Name = "lblFilterCol"
        Me.lblFilterCol.Size = New System.Drawing.Size(21, 20)
        Me.lblFilterCol.TabIndex = 0
        Me.ToolTip.SetToolTip(Me.lblFilterCol, "RGBA Colours")
        '
        'EH_ImageSamplerSettingsDialog
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(492, 273)
        Me.Controls.Add(Me.cntSplit)
        Me.Controls.Add(Me.pnlButtons)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(400, 250)
        Me.Name = "EH_ImageSamplerSettingsDialog"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Image Sampler Settings"
        Me.pnlButtons.ResumeLayout(False)
        Me.cntSplit.Panel1.ResumeLayout(False)
        Me.cntSplit.Panel2.ResumeLayout(False)
        Me.cntSplit.ResumeLayout(False)
        Me.tblControls.ResumeLayout(False)
        Me.tblControls.PerformLayout()
        Me.tblFilters.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents cntSplit As System.Windows.Forms.SplitContainer
    Friend WithEvents pnlImage As EH_DoubleBufferedPanel
    Friend WithEvents tblControls As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblXDomain As System.Windows.Forms.Label
    Friend WithEvents lblYDomain As System.Windows.Forms.Label
    Friend WithEvents txtXDomain As System.Windows.Forms.TextBox
    Friend WithEvents txtYDomain As System.Windows.Forms.TextBox
    Friend WithEvents lblWrap As System.Windows.Forms.Label
    Friend WithEvents cmbTiling As System.Windows.Forms.ComboBox
    Friend WithEvents chkInterpolate As System.Windows.Forms.CheckBox
    Friend WithEvents chkAutoUpdate As System.Windows.Forms.CheckBox
    Friend WithEvents lblPath As System.Windows.Forms.Label
    Friend WithEvents brwPath As EH_FolderPathBrowser
    Friend WithEvents btnPreview As System.Windows.Forms.Button
    Friend WithEvents lblChannel As System.Windows.Forms.Label
    Friend WithEvents tblFilters As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblFilterCol As System.Windows.Forms.Label
    Friend WithEvents lblFilterGreen As System.Windows.Forms.Label
    Friend WithEvents lblFilterRed As System.Windows.Forms.Label
    Friend WithEvents lblFilterAlpha As System.Windows.Forms.Label
    Friend WithEvents lblFilterBlue As System.Windows.Forms.Label
    Friend WithEvents lblFilterVal As System.Windows.Forms.Label
    Friend WithEvents lblFilterSat As System.Windows.Forms.Label
    Friend WithEvents lblFilterHue As System.Windows.Forms.Label
    Friend WithEvents ToolTip As System.Windows.Forms.ToolTip
End Class
End Namespace
