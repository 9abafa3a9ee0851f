Namespace Grasshopper.GUI
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class GH_ParamViewerForm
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
    Me.splitContent = New System.Windows.Forms.SplitContainer()
    Me.TableLayoutPanel2 = New System.Windows.Forms.TableLayoutPanel()
    Me.HtmlTopo = New System.Windows.Forms.WebBrowser()
    Me.TopoLabel = New System.Windows.Forms.Label()
    Me.TableLayoutPanel1 = New System.Windows.Forms.TableLayoutPanel()
    Me.HtmlData = New System.Windows.Forms.WebBrowser()
    Me.DataLabel = New System.Windows.Forms.Label()
    Me.panelToolbar = New Grasshopper.GUI.GH_DoubleBufferedPanel()
    Me.ToolbarTooltip = New Grasshopper.GUI.GH_TooltipComponent()
    CType(Me.splitContent, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.splitContent.Panel1.SuspendLayout()
    Me.splitContent.Panel2.SuspendLayout()
    Me.splitContent.SuspendLayout()
    Me.TableLayoutPanel2.SuspendLayout()
    Me.TableLayoutPanel1.SuspendLayout()
    Me.SuspendLayout()
    '
    'splitContent
    '
    Me.splitContent.Dock = System.Windows.Forms.DockStyle.Fill
    Me.splitContent.Location = New System.Drawing.Point(0, 32)
    Me.splitContent.Name = "splitContent"
    Me.splitContent.Orientation = System.Windows.Forms.Orientation.Horizontal
    '
    'splitContent.Panel1
    '
    Me.splitContent.Panel1.Controls.Add(Me.TableLayoutPanel2)
    Me.splitContent.Panel1MinSize = 22
    '
    'splitContent.Panel2
    '
    Me.splitContent.Panel2.Controls.Add(Me.TableLayoutPanel1)
    Me.splitContent.Panel2MinSize = 22
    Me.splitContent.Size = New System.Drawing.Size(281, 536)
    Me.splitContent.SplitterDistance = 154
    Me.splitContent.SplitterWidth = 10
    Me.splitContent.TabIndex = 0
    '
    'TableLayoutPanel2
    '
    Me.TableLayoutPanel2.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.[Single]
    Me.TableLayoutPanel2.ColumnCount = 1
    Me.TableLayoutPanel2.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel2.Controls.Add(Me.HtmlTopo, 0, 1)
    Me.TableLayoutPanel2.Controls.Add(Me.TopoLabel, 0, 0)
    Me.TableLayoutPanel2.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayoutPanel2.Location = New System.Drawing.Point(0, 0)
    Me.TableLayoutPanel2.Name = "TableLayoutPanel2"
    Me.TableLayoutPanel2.RowCount = 2
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel2.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel2.Size = New System.Drawing.Size(281, 154)
    Me.TableLayoutPanel2.TabIndex = 0
    '
    'HtmlTopo
    '
    Me.HtmlTopo.AllowNavigation = False
    Me.HtmlTopo.AllowWebBrowserDrop = False
    Me.HtmlTopo.Dock = System.Windows.Forms.DockStyle.Fill
    Me.HtmlTopo.IsWebBrowserContextMenuEnabled = False
    Me.HtmlTopo.Location = New System.Drawing.Point(1, 24)
    Me.HtmlTopo.Margin = New System.Windows.Forms.Padding(0)
    Me.HtmlTopo.MinimumSize = New System.Drawing.Size(20, 20)
    Me.HtmlTopo.Name = "HtmlTopo"
    Me.HtmlTopo.Size = New System.Drawing.Size(279, 129)
    Me.HtmlTopo.TabIndex = 0
    Me.HtmlTopo.WebBrowserShortcutsEnabled = False
    '
    'TopoLabel
    '
    Me.TopoLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TopoLabel.Location = New System.Drawing.Point(4, 1)
    Me.TopoLabel.Name = "TopoLabel"
    Me.TopoLabel.Size = New System.Drawing.Size(273, 22)
    Me.TopoLabel.TabIndex = 5
    Me.TopoLabel.Text = "Topology"
    Me.TopoLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'TableLayoutPanel1
    '
    Me.TableLayoutPanel1.CellBorderStyle = System.Windows.Forms.TableLayoutPanelCellBorderStyle.[Single]
    Me.TableLayoutPanel1.ColumnCount = 1
    Me.TableLayoutPanel1.ColumnStyles.Add(New System.Windows.Forms.ColumnStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.Controls.Add(Me.HtmlData, 0, 1)
    Me.TableLayoutPanel1.Controls.Add(Me.DataLabel, 0, 0)
    Me.TableLayoutPanel1.Dock = System.Windows.Forms.DockStyle.Fill
    Me.TableLayoutPanel1.Location = New System.Drawing.Point(0, 0)
    Me.TableLayoutPanel1.Name = "TableLayoutPanel1"
    Me.TableLayoutPanel1.RowCount = 2
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Absolute, 22.0!))
    Me.TableLayoutPanel1.RowStyles.Add(New System.Windows.Forms.RowStyle(System.Windows.Forms.SizeType.Percent, 100.0!))
    Me.TableLayoutPanel1.Size = New System.Drawing.Size(281, 372)
    Me.TableLayoutPanel1.TabIndex = 0
    '
    'HtmlData
    '
    Me.HtmlData.AllowNavigation = False
    Me.HtmlData.AllowWebBrowserDrop = False
    Me.HtmlData.Dock = System.Windows.Forms.DockStyle.Fill
    Me.HtmlData.IsWebBrowserContextMenuEnabled = False
    Me.HtmlData.Location = New System.Drawing.Point(1, 24)
    Me.HtmlData.Margin = New System.Windows.Forms.Padding(0)
    Me.HtmlData.MinimumSize = New System.Drawing.Size(20, 20)
    Me.HtmlData.Name = "HtmlData"
    Me.HtmlData.Size = New System.Drawing.Size(279, 347)
    Me.HtmlData.TabIndex = 3
    Me.HtmlData.WebBrowserShortcutsEnabled = False
    '
    'DataLabel
    '
    Me.DataLabel.Dock = System.Windows.Forms.DockStyle.Fill
    Me.DataLabel.Location = New System.Drawing.Point(4, 1)
    Me.DataLabel.Name = "DataLabel"
    Me.DataLabel.Size = New System.Drawing.Size(273, 22)
    Me.DataLabel.TabIndex = 4
    Me.DataLabel.Text = "Data"
    Me.DataLabel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
    '
    'panelToolbar
    '
    Me.panelToolbar.Dock = System.Windows.Forms.DockStyle.Top
    Me.panelToolbar.Location = New System.Drawing.Point(0, 0)
    Me.panelToolbar.Name = "panelToolbar"
    Me.panelToolbar.Size = New System.Drawing.Size(281, 32)
    Me.panelToolbar.TabIndex = 2
    '
    'ToolbarTooltip
    '
    Me.ToolbarTooltip.Tag = Nothing
    Me.ToolbarTooltip.Target = Me.panelToolbar
    '
    'GH_ParamViewerForm
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.ClientSize = New System.Drawing.Size(281, 568)
    Me.Controls.Add(Me.splitContent)
    Me.Controls.Add(Me.panelToolbar)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.MinimumSize = New System.Drawing.Size(150, 200)
    Me.Name = "GH_ParamViewerForm"
    Me.ShowIcon = False
    Me.ShowInTaskbar = False
    Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
    Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
    Me.Text = "Data Viewer"
    Me.splitContent.Panel1.ResumeLayout(False)
    Me.splitContent.Panel2.ResumeLayout(False)
    CType(Me.splitContent, System.ComponentModel.ISupportInitialize).EndInit()
    Me.splitContent.ResumeLayout(False)
    Me.TableLayoutPanel2.ResumeLayout(False)
    Me.TableLayoutPanel1.ResumeLayout(False)
    Me.ResumeLayout(False)

  End Sub
  Friend WithEvents splitContent As System.Windows.Forms.SplitContainer
  Friend WithEvents panelToolbar As GH_DoubleBufferedPanel
  Friend WithEvents ToolbarTooltip As GH_TooltipComponent
  Friend WithEvents HtmlData As System.Windows.Forms.WebBrowser
  Friend WithEvents HtmlTopo As System.Windows.Forms.WebBrowser
  Friend WithEvents TableLayoutPanel1 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents DataLabel As System.Windows.Forms.Label
  Friend WithEvents TableLayoutPanel2 As System.Windows.Forms.TableLayoutPanel
  Friend WithEvents TopoLabel As System.Windows.Forms.Label

End Class
End Namespace
