Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class GH_UndoServerBrowser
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
        Me.layoutTable = New System.Windows.Forms.TableLayoutPanel()
        Me.undoPanel = New System.Windows.Forms.Panel()
        Me.undoList = New Grasshopper.GUI.GH_DoubleBufferedPanel()
        Me.undoScroll = New Grasshopper.GUI.GH_VerticalScrollBar()
        Me.layoutTable.SuspendLayout()
        Me.undoPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'layoutTable
        '
        Me.layoutTable.ColumnCount = 2
        Me.layoutTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.layoutTable.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 50.0!))
        Me.layoutTable.Controls.Add(Me.undoPanel, 0, 0)
        Me.layoutTable.Dock = System.Windows.Forms.DockStyle.Fill
        Me.layoutTable.Location = New System.Drawing.Point(0, 0)
        Me.layoutTable.Name = "layoutTable"
        Me.layoutTable.RowCount = 1
        Me.layoutTable.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
        Me.layoutTable.Size = New System.Drawing.Size(470, 487)
        Me.layoutTable.TabIndex = 0
        '
        'undoPanel
        '
        Me.undoPanel.AutoScroll = True
        Me.undoPanel.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.undoPanel.Controls.Add(Me.undoList)
        Me.undoPanel.Controls.Add(Me.undoScroll)
        Me.undoPanel.Dock = System.Windows.Forms.DockStyle.Fill
        Me.undoPanel.Location = New System.Drawing.Point(3, 3)
        Me.undoPanel.Name = "undoPanel"
        Me.undoPanel.Size = New System.Drawing.Size(229, 481)
        Me.undoPanel.TabIndex = 1
        '
        'undoList
        '
        Me.undoList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.undoList.Location = New System.Drawing.Point(0, 0)
        Me.undoList.Name = "undoList"
        Me.undoList.Size = New System.Drawing.Size(209, 477)
        Me.undoList.TabIndex = 0
        '
        'undoScroll
        '
        Me.undoScroll.BackColor = System.Drawing.SystemColors.Control
        Me.undoScroll.Dock = System.Windows.Forms.DockStyle.Right
        Me.undoScroll.ImpliedVerticalOffset = 0
        Me.undoScroll.Location = New System.Drawing.Point(209, 0)
        Me.undoScroll.Name = "undoScroll"
        Me.undoScroll.Padding = New System.Windows.Forms.Padding(2)
        Me.undoScroll.ScreenHeight = 477
        Me.undoScroll.Size = New System.Drawing.Size(16, 477)
        Me.undoScroll.TabIndex = 0
        Me.undoScroll.TargetHeight = 600
        Me.undoScroll.TargetRatio = 0R
        '
        'GH_UndoServerBrowser
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(470, 487)
        Me.Controls.Add(Me.layoutTable)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "GH_UndoServerBrowser"
        Me.Text = "Undo Server"
        Me.layoutTable.ResumeLayout(False)
        Me.undoPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents layoutTable As TableLayoutPanel
    Friend WithEvents undoList As GH_DoubleBufferedPanel
    Friend WithEvents undoPanel As Panel
    Friend WithEvents undoScroll As GH_VerticalScrollBar
End Class
End Namespace
