Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_HiResExportForm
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
        Me.lblZoomFactor = New System.Windows.Forms.Label()
        Me.pthFile = New Grasshopper.GUI.GH_FolderPathBrowser()
        Me.lblPath = New System.Windows.Forms.Label()
        Me.ColourPicker = New Grasshopper.GUI.GH_ColourPicker()
        Me.ZoomSlider = New Grasshopper.GUI.GH_Slider()
        Me.pnlButtons.SuspendLayout()
        Me.tblOptions.SuspendLayout()
        Me.SuspendLayout()
        '
        'pnlButtons
        '
        Me.pnlButtons.Controls.Add(Me.btnOK)
        Me.pnlButtons.Controls.Add(Me.btnCancel)
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.pnlButtons.Location = New System.Drawing.Point(3, 410)
        Me.pnlButtons.Name = "pnlButtons"
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(0, 8, 0, 0)
        Me.pnlButtons.Size = New System.Drawing.Size(319, 32)
        Me.pnlButtons.TabIndex = 1
        '
        'btnOK
        '
        Me.btnOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btnOK.Dock = System.Windows.Forms.DockStyle.Right
        Me.btnOK.Location = New System.Drawing.Point(159, 8)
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
        Me.btnCancel.Location = New System.Drawing.Point(239, 8)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(80, 24)
        Me.btnCancel.TabIndex = 0
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.UseVisualStyleBackColor = True
        '
        'tblOptions
        '
        Me.tblOptions.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.Inset
        Me.tblOptions.ColumnCount = 2
        Me.tblOptions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Absolute, 80.0!))
        Me.tblOptions.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblOptions.Controls.Add(Me.lblBackground, 0, 2)
        Me.tblOptions.Controls.Add(Me.lblZoomFactor, 0, 1)
        Me.tblOptions.Controls.Add(Me.pthFile, 1, 0)
        Me.tblOptions.Controls.Add(Me.lblPath, 0, 0)
        Me.tblOptions.Controls.Add(Me.ColourPicker, 1, 2)
        Me.tblOptions.Controls.Add(Me.ZoomSlider, 1, 1)
        Me.tblOptions.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblOptions.Location = New System.Drawing.Point(3, 3)
        Me.tblOptions.Name = "tblOptions"
        Me.tblOptions.RowCount = 3
        Me.tblOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblOptions.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblOptions.Size = New System.Drawing.Size(319, 407)
        Me.tblOptions.TabIndex = 2
        '
        'lblBackground
        '
        Me.lblBackground.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblBackground.Location = New System.Drawing.Point(7, 46)
        Me.lblBackground.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblBackground.Name = "lblBackground"
        Me.lblBackground.Size = New System.Drawing.Size(75, 359)
        Me.lblBackground.TabIndex = 6
        Me.lblBackground.Text = "Canvas Background"
        Me.lblBackground.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lblZoomFactor
        '
        Me.lblZoomFactor.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblZoomFactor.Location = New System.Drawing.Point(7, 24)
        Me.lblZoomFactor.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblZoomFactor.Name = "lblZoomFactor"
        Me.lblZoomFactor.Size = New System.Drawing.Size(75, 20)
        Me.lblZoomFactor.TabIndex = 2
        Me.lblZoomFactor.Text = "Zoom"
        Me.lblZoomFactor.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'pthFile
        '
        Me.pthFile.BackColor = System.Drawing.SystemColors.Window
        Me.pthFile.BrowseText = "Export location"
        Me.pthFile.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pthFile.Filter = "Portable Network Graphics (*.png)|*.png|Windows Bitmap (*.bmp)|*.bmp|JPEG image " &
    "(*.jpg)|*.jpg;*.jpeg"
        Me.pthFile.Location = New System.Drawing.Point(84, 2)
        Me.pthFile.Margin = New System.Windows.Forms.Padding(0)
        Me.pthFile.Name = "pthFile"
        Me.pthFile.Path = ""
        Me.pthFile.RequireExisting = False
        Me.pthFile.Size = New System.Drawing.Size(233, 20)
        Me.pthFile.TabIndex = 0
        '
        'lblPath
        '
        Me.lblPath.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblPath.Location = New System.Drawing.Point(7, 2)
        Me.lblPath.Margin = New System.Windows.Forms.Padding(5, 0, 0, 0)
        Me.lblPath.Name = "lblPath"
        Me.lblPath.Size = New System.Drawing.Size(75, 20)
        Me.lblPath.TabIndex = 1
        Me.lblPath.Text = "Image file"
        Me.lblPath.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'ColourPicker
        '
        Me.ColourPicker.AllowNumericInput = True
        Me.ColourPicker.Colour = System.Drawing.Color.FromArgb(CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(128, Byte), Integer))
        Me.ColourPicker.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ColourPicker.Location = New System.Drawing.Point(87, 49)
        Me.ColourPicker.Name = "ColourPicker"
        Me.ColourPicker.Padding = New System.Windows.Forms.Padding(10)
        Me.ColourPicker.ShowAlphaSlider = True
        Me.ColourPicker.ShowChannelSliders = True
        Me.ColourPicker.Size = New System.Drawing.Size(227, 353)
        Me.ColourPicker.TabIndex = 7
        '
        'ZoomSlider
        '
        Me.ZoomSlider.ControlEdgeColour = System.Drawing.SystemColors.ControlText
        Me.ZoomSlider.ControlShadowColour = System.Drawing.Color.FromArgb(CType(CType(30, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer))
        Me.ZoomSlider.DecimalPlaces = 1
        Me.ZoomSlider.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ZoomSlider.DrawControlBorder = False
        Me.ZoomSlider.DrawControlShadows = False
        Me.ZoomSlider.FormatMask = "{0}"
        Me.ZoomSlider.GripBottomColour = System.Drawing.SystemColors.Window
        Me.ZoomSlider.GripDisplay = Grasshopper.GUI.Base.GH_SliderGripDisplay.Numeric
        Me.ZoomSlider.GripEdgeColour = System.Drawing.SystemColors.ControlText
        Me.ZoomSlider.GripTopColour = System.Drawing.SystemColors.Window
        Me.ZoomSlider.Location = New System.Drawing.Point(84, 24)
        Me.ZoomSlider.Margin = New System.Windows.Forms.Padding(0)
        Me.ZoomSlider.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.ZoomSlider.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.ZoomSlider.Name = "ZoomSlider"
        Me.ZoomSlider.Padding = New System.Windows.Forms.Padding(0, 0, 1, 1)
        Me.ZoomSlider.RailBrightColour = System.Drawing.SystemColors.ControlLightLight
        Me.ZoomSlider.RailDarkColour = System.Drawing.SystemColors.ControlDark
        Me.ZoomSlider.RailDisplay = Grasshopper.GUI.Base.GH_SliderRailDisplay.Simple
        Me.ZoomSlider.RailEmptyColour = System.Drawing.SystemColors.Control
        Me.ZoomSlider.RailFullColour = System.Drawing.SystemColors.Highlight
        Me.ZoomSlider.ShadowSize = New System.Windows.Forms.Padding(5, 5, 0, 0)
        Me.ZoomSlider.ShowTextInputOnDoubleClick = True
        Me.ZoomSlider.ShowTextInputOnKeyDown = True
        Me.ZoomSlider.Size = New System.Drawing.Size(233, 20)
        Me.ZoomSlider.TabIndex = 8
        Me.ZoomSlider.TextColour = System.Drawing.SystemColors.ControlText
        Me.ZoomSlider.TickCount = 10
        Me.ZoomSlider.TickDisplay = Grasshopper.GUI.Base.GH_SliderTickDisplay.Simple
        Me.ZoomSlider.TickFrequency = 5
        Me.ZoomSlider.Type = Grasshopper.GUI.Base.GH_SliderAccuracy.[Float]
        Me.ZoomSlider.Value = New Decimal(New Integer() {2, 0, 0, 0})
        '
        'GH_HiResExportForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(325, 445)
        Me.Controls.Add(Me.tblOptions)
        Me.Controls.Add(Me.pnlButtons)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.MinimumSize = New System.Drawing.Size(335, 470)
        Me.Name = "GH_HiResExportForm"
        Me.Padding = New System.Windows.Forms.Padding(3)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Image Export Options"
        Me.pnlButtons.ResumeLayout(False)
        Me.tblOptions.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents pthFile As GH_FolderPathBrowser
    Friend WithEvents pnlButtons As System.Windows.Forms.Panel
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents tblOptions As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblPath As System.Windows.Forms.Label
    Friend WithEvents lblZoomFactor As System.Windows.Forms.Label
    Friend WithEvents lblBackground As System.Windows.Forms.Label
    Friend WithEvents ColourPicker As GH_ColourPicker
    Friend WithEvents ZoomSlider As GH_Slider
End Class
End Namespace
