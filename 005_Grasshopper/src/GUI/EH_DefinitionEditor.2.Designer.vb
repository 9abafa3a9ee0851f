Namespace Grasshopper.GUI
Partial Class EH_DefinitionEditor
    Inherits System.Windows.Forms.Form

    Friend WithEvents MainPageToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents InterfaceExplainedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PersistentDataExplainedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents VolatileDataExplainedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DatastreamMatchingExplainedToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator18 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents DownloadExampleFilesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CanvasSplitter As Grasshopper.GUI.EH_Splitter
    Friend WithEvents HistoryObjectsWikiPageToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ExpressionLanguageWikiToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSketch As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWindow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCollapseWindow As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHideDuringPickers As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenGLSprites As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Panel1 As System.Windows.Forms.Panel
    Friend WithEvents CanvasToolbar As System.Windows.Forms.ToolStrip
    Friend WithEvents cmbZoom As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents btnNamedViews As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents btnStoreView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator13 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator20 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnRecompute As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator21 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnBakeSelected As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnPreviewSettings As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents btnNoPreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnWireframePreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnShadedPreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuObjectBrowser As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEventLog As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFocusUpperLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFocusUpperRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator22 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuZoomExtents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFocusLowerLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFocusLowerRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnStartSketch As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator17 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPreviewSolutionGeometry As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShadeSolutionGeometry As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents cmbDefinitions As System.Windows.Forms.ToolStripComboBox
    Friend WithEvents ToolStripSeparator23 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuShowCanvasToolbar As System.Windows.Forms.ToolStripMenuItem
End Class
End Namespace
