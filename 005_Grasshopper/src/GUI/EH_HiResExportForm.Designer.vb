Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class EH_HiResExportForm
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
        Me.tblOptions = New System.Windows.Forms.TableLayoutPanel()
        Me.lblBackground = New System.Windows.Forms.Label()
        Me.lblTileSize = New System.Windows.Forms.Label()
        Me.lblZoomFactor = New System.Windows.Forms.Label()
        Me.lblPath = New System.Windows.Forms.Label()
        Me.tblSizes = New System.Windows.Forms.TableLayoutPanel()
        Me.pnlColor = New Grasshopper.GUI.EH_DoubleBufferedPanel()
        Me.pthFile = New Grasshopper.GUI.EH_FolderPathBrowser()
        Me.sldZoom = New Grasshopper.GUI.EH_Slider()
        Me.pnl500 = New Grasshopper.GUI.EH_DoubleBufferedPanel()
        Me.pnl800 = New Grasshopper.GUI.EH_DoubleBufferedPanel()
        Me.pnl1000 = New Grasshopper.GUI.EH_DoubleBufferedPanel()
        Me.pnlButtons.SuspendLayout()
        Me.tblOptions.SuspendLayout()
        Me.tblSizes.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnOK)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(3, 118)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.pnlButtons.Size = New System.Drawing.Size(286, 32)
        Me.pnlButtons.TabIndex = 1
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(126, 8)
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
        Me.btnCancel.Location = New System.Drawing.Point(206, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'tblOptions
        '
        Me.tblOptions.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.[Inset]
        Me.tblOptions.ColumnCount = 2
        Me.tblOptions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.tblOptions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblOptions.Controls.Add(Me.pnlColor, 1, 3)
        Me.tblOptions.Controls.Add(Me.lblBackground, 0, 3)
        Me.tblOptions.Controls.Add(Me.lblTileSize, 0, 2)
        Me.tblOptions.Controls.Add(Me.lblZoomFactor, 0, 1)
        Me.tblOptions.Controls.Add(Me.pthFile, 1, 0)
        Me.tblOptions.Controls.Add(Me.lblPath, 0, 0)
        Me.tblOptions.Controls.Add(Me.sldZoom, 1, 1)
        Me.tblOptions.Controls.Add(Me.tblSizes, 1, 2)
        Me.tblOptions.Dock = System.Windows.Forms.DockStyle.Top
        Me.tblOptions.Location = New System.Drawing.Point(3, 3)
        Me.tblOptions.Name = "tblOptions"
        Me.tblOptions.RowCount = 4
        Me.tblOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 45.0!))
        Me.tblOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblOptions.Size = New System.Drawing.Size(286, 115)
        Me.tblOptions.TabIndex = 2
        '
        'lblBackground
        '
        Me.lblBackground.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblBackground.Location = New System.Drawing.Point(7, 93)
        Me.lblBackground.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblBackground.Name = "lblBackground"
        Me.lblBackground.Size = New System.Drawing.Size(75, 20)
        Me.lblBackground.TabIndex = 6
        Me.lblBackground.Text = "Background"
        Me.lblBackground.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblTileSize
        '
        Me.lblTileSize.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblTileSize.Location = New System.Drawing.Point(7, 46)
        Me.lblTileSize.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblTileSize.Name = "lblTileSize"
        Me.lblTileSize.Size = New System.Drawing.Size(75, 45)
        Me.lblTileSize.TabIndex = 4
        Me.lblTileSize.Text = "Tile size"
        Me.lblTileSize.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblZoomFactor
        '
        Me.lblZoomFactor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblZoomFactor.Location = New System.Drawing.Point(7, 24)
        Me.lblZoomFactor.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblZoomFactor.Name = "lblZoomFactor"
        Me.lblZoomFactor.Size = New System.Drawing.Size(75, 20)
        Me.lblZoomFactor.TabIndex = 2
        Me.lblZoomFactor.Text = "Zoom factor"
        Me.lblZoomFactor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblPath
        '
        Me.lblPath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblPath.Location = New System.Drawing.Point(7, 2)
        Me.lblPath.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblPath.Name = "lblPath"
        Me.lblPath.Size = New System.Drawing.Size(75, 20)
        Me.lblPath.TabIndex = 1
        Me.lblPath.Text = "File path"
        Me.lblPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tblSizes
        '
        Me.tblSizes.ColumnCount = 3
        Me.tblSizes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tblSizes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tblSizes.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 33.33333!))
        Me.tblSizes.Controls.Add(Me.pnl500, 2, 0)
        Me.tblSizes.Controls.Add(Me.pnl800, 1, 0)
        Me.tblSizes.Controls.Add(Me.pnl1000, 0, 0)
        Me.tblSizes.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblSizes.Location = New System.Drawing.Point(84, 46)
        Me.tblSizes.Margin = New System.Windows.Forms.Padding(0)
        Me.tblSizes.Name = "tblSizes"
        Me.tblSizes.RowCount = 1
        Me.tblSizes.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblSizes.Size = New System.Drawing.Size(200, 45)
        Me.tblSizes.TabIndex = 5
        '
        'pnlColor
        '
        Me.pnlColor.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.pnlColor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlColor.Location = New System.Drawing.Point(84, 93)
        Me.pnlColor.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlColor.Name = "pnlColor"
        Me.pnlColor.Size = New System.Drawing.Size(200, 20)
        Me.pnlColor.TabIndex = 7
        '
        'pthFile
        '
        Me.pthFile.BackColor = System.Drawing.SystemColors.Window
        Me.pthFile.BrowseText = "Export location"
        Me.pthFile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pthFile.Filter = "Portable Network Graphics (*.png)|*.png|Windows Bitmap (*.bmp)|*.bmp|JPEG image (*" & _
            ".jpg)|*.jpg;*.jpeg"
        Me.pthFile.Location = New System.Drawing.Point(84, 2)
        Me.pthFile.Margin = New System.Windows.Forms.Padding(0)
        Me.pthFile.Name = "pthFile"
        Me.pthFile.Path = ""
        Me.pthFile.RequireExisting = False
        Me.pthFile.Size = New System.Drawing.Size(200, 20)
        Me.pthFile.TabIndex = 0
        '
        'sldZoom
        '
        Me.sldZoom.DisplayFormat = "{0}"
        Me.sldZoom.Dock = System.Windows.Forms.DockStyle.Fill
        Me.sldZoom.DrawRail = True
        Me.sldZoom.GripBackColor = System.Drawing.SystemColors.Window
        Me.sldZoom.GripForeColor = System.Drawing.SystemColors.WindowText
        Me.sldZoom.Location = New System.Drawing.Point(84, 24)
        Me.sldZoom.Margin = New System.Windows.Forms.Padding(0)
        Me.sldZoom.Max = 10.0R
        Me.sldZoom.Min = 0.1R
        Me.sldZoom.Name = "sldZoom"
        Me.sldZoom.NumericFormat = "##0.0"
        Me.sldZoom.Size = New System.Drawing.Size(200, 20)
        Me.sldZoom.TabIndex = 3
        Me.sldZoom.TickFrequency = 20
        Me.sldZoom.Value = 4.0R
        Me.sldZoom.ValueF = 4.0!
        '
        'pnl500
        '
        Me.pnl500.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnl500.Location = New System.Drawing.Point(132, 0)
        Me.pnl500.Margin = New System.Windows.Forms.Padding(0)
        Me.pnl500.Name = "pnl500"
        Me.pnl500.Size = New System.Drawing.Size(68, 45)
        Me.pnl500.TabIndex = 2
        '
        'pnl800
        '
        Me.pnl800.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnl800.Location = New System.Drawing.Point(66, 0)
        Me.pnl800.Margin = New System.Windows.Forms.Padding(0)
        Me.pnl800.Name = "pnl800"
        Me.pnl800.Size = New System.Drawing.Size(66, 45)
        Me.pnl800.TabIndex = 1
        '
        'pnl1000
        '
        Me.pnl1000.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnl1000.Location = New System.Drawing.Point(0, 0)
        Me.pnl1000.Margin = New System.Windows.Forms.Padding(0)
        Me.pnl1000.Name = "pnl1000"
        Me.pnl1000.Size = New System.Drawing.Size(66, 45)
        Me.pnl1000.TabIndex = 0
        '
        'EH_HiResExportForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(292, 153)
        Me.Controls.Add(Me.tblOptions)
        Me.Controls.Add(Me.pnlButtons)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(240, 180)
        Me.Name = "EH_HiResExportForm"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Image Export Options"
        Me.pnlButtons.ResumeLayout(False)
        Me.tblOptions.ResumeLayout(False)
        Me.tblSizes.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents pthFile As Grasshopper.GUI.EH_FolderPathBrowser
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents tblOptions As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblPath As System.Windows.Forms.Label
    Friend WithEvents lblZoomFactor As System.Windows.Forms.Label
    Friend WithEvents sldZoom As Grasshopper.GUI.EH_Slider
    Friend WithEvents lblTileSize As System.Windows.Forms.Label
    Friend WithEvents tblSizes As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents pnl1000 As Grasshopper.GUI.EH_DoubleBufferedPanel
    Friend WithEvents pnl500 As Grasshopper.GUI.EH_DoubleBufferedPanel
    Friend WithEvents pnl800 As Grasshopper.GUI.EH_DoubleBufferedPanel
    Friend WithEvents lblBackground As System.Windows.Forms.Label
    Friend WithEvents pnlColor As Grasshopper.GUI.EH_DoubleBufferedPanel
End Class
End Namespace
