Namespace Grasshopper.GUI
Partial Class GH_DocumentEditor
  Inherits System.Windows.Forms.Form

  Friend WithEvents mnuSettingsFolder As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuTogglePreview As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents ToolStripSeparator24 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuEnableSelection As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDisableSelection As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuGroupSelection As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents ToolStripSeparator30 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuDrawSeparators As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuPreviewSettings As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents CanvasToolbar As GH_Toolstrip
  Friend WithEvents ZoomComboBox As System.Windows.Forms.ToolStripComboBox
  Friend WithEvents ZoomExtentsButton As System.Windows.Forms.ToolStripSplitButton
  Friend WithEvents btnZoomSelected As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents btnZoomUpperLeft As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents btnZoomUpperRight As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents btnZoomLowerLeft As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents btnZoomLowerRight As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents ToolStripSeparator20 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents PreviewSettingsButton As System.Windows.Forms.ToolStripButton
  Friend WithEvents MainMenu As GH_MenuStrip
  Friend WithEvents mnuDownloadSDKDocs As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDrawMeshEdges As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents ToolStripSeparator31 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuUserObjectFolder As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuCreateUserObject As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuInsertCluster As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuVersionHistory As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuRhinoZoomSelected As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDrawAllComponents As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuPasteInPlace As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuPasteInCenter As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuFind As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuGHAFolder As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents lblVersion As System.Windows.Forms.ToolStripStatusLabel
  Friend WithEvents mnuSpecialFolders As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuClusterSelection As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDeleteState As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuUndoServer As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuDataViewer As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuShowTooltip As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents mnuPreferences As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents ToolStripSeparator33 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents mnuRibbonTabIcons As System.Windows.Forms.ToolStripMenuItem
  Friend WithEvents ToolStripSeparator34 As System.Windows.Forms.ToolStripSeparator
  Friend WithEvents GH_AnimatedProcessPanel1 As GH_AnimatedProcessPanel
End Class
End Namespace
