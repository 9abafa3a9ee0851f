Namespace Grasshopper.GUI
Partial Class EH_DefinitionEditor
    Inherits System.Windows.Forms.Form

    Friend WithEvents mnuBlankWidgetItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCategoryPanels As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRemoteControlPanel As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NoNamedViewsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuArrange As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBringToFront As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMoveForwards As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMoveBackwards As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPutToBack As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator19 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSortSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCloseHelpForms As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator24 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPreviewOn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPreviewOff As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDrawIcons As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents rbnCategories As Grasshopper.GUI.RibbonControl.EH_RibbonControl
    Friend WithEvents mnuDeferredRedraw As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGrasshopperGroup As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents lblRSS As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblStatusSeparator As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuUndoMarker As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUndoServerRecords As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRecentFiles As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMRU As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents NoRecentFilesToolStripMenuItem1 As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuMergeDefinition As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator6 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuPlaneRadius As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnNavigate As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuClearIgnoreList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDrawFancyWires As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnZoomExtents As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents btnZoomUpperLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnZoomUpperRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnZoomLowerLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnZoomLowerRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnPreviewOn As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnPreviewOff As System.Windows.Forms.ToolStripButton
    Friend WithEvents btnAlign As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents btnAlignLeft As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnAlignTop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnAlignRight As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnAlignBottom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator27 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents btnAlignVertical As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnAlignHorizontal As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AlignEditor As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator26 As System.Windows.Forms.ToolStripSeparator
End Class
End Namespace
