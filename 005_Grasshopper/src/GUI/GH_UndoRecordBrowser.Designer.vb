Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_UndoRecordBrowser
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GH_UndoRecordBrowser))
        Me.tblLayout = New System.Windows.Forms.TableLayoutPanel()
        Me.tvwRedo = New System.Windows.Forms.TreeView()
        Me.brImages = New System.Windows.Forms.ImageList(Me.components)
        Me.lblRedo = New System.Windows.Forms.Label()
        Me.lblUndo = New System.Windows.Forms.Label()
        Me.tvwUndo = New System.Windows.Forms.TreeView()
        Me.tblLayout.SuspendLayout()
        Me.SuspendLayout()
        '
        'tblLayout
        '
        Me.tblLayout.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.[Single]
        Me.tblLayout.ColumnCount = 2
        Me.tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tblLayout.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.tblLayout.Controls.Add(Me.tvwRedo, 1, 1)
        Me.tblLayout.Controls.Add(Me.lblRedo, 1, 0)
        Me.tblLayout.Controls.Add(Me.lblUndo, 0, 0)
        Me.tblLayout.Controls.Add(Me.tvwUndo, 0, 1)
        Me.tblLayout.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tblLayout.Location = New System.Drawing.Point(5, 5)
        Me.tblLayout.Name = "tblLayout"
        Me.tblLayout.RowCount = 2
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 20.0!))
        Me.tblLayout.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.tblLayout.Size = New System.Drawing.Size(389, 385)
        Me.tblLayout.TabIndex = 0
        '
        'tvwRedo
        '
        Me.tvwRedo.BackColor = System.Drawing.SystemColors.Control
        Me.tvwRedo.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tvwRedo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvwRedo.ImageIndex = 0
        Me.tvwRedo.ImageList = Me.brImages
        Me.tvwRedo.Location = New System.Drawing.Point(195, 22)
        Me.tvwRedo.Margin = New System.Windows.Forms.Padding(0)
        Me.tvwRedo.Name = "tvwRedo"
        Me.tvwRedo.SelectedImageIndex = 0
        Me.tvwRedo.Size = New System.Drawing.Size(193, 362)
        Me.tvwRedo.TabIndex = 3
        '
        'brImages
        '
        Me.brImages.ImageStream = CType(resources.GetObject("brImages.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.brImages.TransparentColor = System.Drawing.Color.Transparent
        Me.brImages.Images.SetKeyName(0, "UndoBrowser_UndoRecord.png")
        Me.brImages.Images.SetKeyName(1, "UndoBrowser_RedoRecord.png")
        Me.brImages.Images.SetKeyName(2, "UndoBrowser_UndoAction.png")
        Me.brImages.Images.SetKeyName(3, "UndoBrowser_RedoAction.png")
        '
        'lblRedo
        '
        Me.lblRedo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblRedo.Location = New System.Drawing.Point(195, 1)
        Me.lblRedo.Margin = New System.Windows.Forms.Padding(0)
        Me.lblRedo.Name = "lblRedo"
        Me.lblRedo.Size = New System.Drawing.Size(193, 20)
        Me.lblRedo.TabIndex = 1
        Me.lblRedo.Text = "Redo records"
        Me.lblRedo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'lblUndo
        '
        Me.lblUndo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lblUndo.Location = New System.Drawing.Point(1, 1)
        Me.lblUndo.Margin = New System.Windows.Forms.Padding(0)
        Me.lblUndo.Name = "lblUndo"
        Me.lblUndo.Size = New System.Drawing.Size(193, 20)
        Me.lblUndo.TabIndex = 0
        Me.lblUndo.Text = "Undo records"
        Me.lblUndo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'tvwUndo
        '
        Me.tvwUndo.BackColor = System.Drawing.SystemColors.Control
        Me.tvwUndo.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.tvwUndo.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tvwUndo.ImageIndex = 0
        Me.tvwUndo.ImageList = Me.brImages
        Me.tvwUndo.Location = New System.Drawing.Point(1, 22)
        Me.tvwUndo.Margin = New System.Windows.Forms.Padding(0)
        Me.tvwUndo.Name = "tvwUndo"
        Me.tvwUndo.SelectedImageIndex = 0
        Me.tvwUndo.Size = New System.Drawing.Size(193, 362)
        Me.tvwUndo.TabIndex = 2
        '
        'GH_UndoRecordBrowser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(399, 395)
        Me.Controls.Add(Me.tblLayout)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "GH_UndoRecordBrowser"
        Me.Padding = New System.Windows.Forms.Padding(5)
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.Text = "Grasshopper Undo/Redo record browser"
        Me.tblLayout.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents tblLayout As System.Windows.Forms.TableLayoutPanel
    Friend WithEvents lblRedo As System.Windows.Forms.Label
    Friend WithEvents lblUndo As System.Windows.Forms.Label
    Friend WithEvents tvwUndo As System.Windows.Forms.TreeView
    Friend WithEvents tvwRedo As System.Windows.Forms.TreeView
    Friend WithEvents brImages As System.Windows.Forms.ImageList
End Class
End Namespace
