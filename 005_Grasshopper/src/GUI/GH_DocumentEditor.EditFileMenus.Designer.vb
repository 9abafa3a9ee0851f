Namespace Grasshopper.GUI

Partial Class GH_DocumentEditor
    Inherits System.Windows.Forms.Form

    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuEdit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSolution As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHelp As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents StatusBar As System.Windows.Forms.StatusStrip
    Friend WithEvents lblMessage As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents mnuUndo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRedo As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPaste As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDelete As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator3 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuSelectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDeselectAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuInvertSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator5 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuShiftUpstream As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuShiftDownstream As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGrowUpstream As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGrowDownstream As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuGrowSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRecompute As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuBakeSelected As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Canvas As Global.Grasshopper.GUI.Canvas.GH_Canvas
    Friend WithEvents mnuNewDocument As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpenDocument As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveDocument As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveDocumentAs As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator7 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuClose As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSaveCopy As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator8 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuDocumentProperties As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator9 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuAbout As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator10 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator12 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuStoreCurrentView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuRestoreView As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWidgets As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator16 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents ToolStripSeparator15 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents CanvasSplitter As GH_Splitter
End Class

End Namespace
