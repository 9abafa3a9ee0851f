Namespace Grasshopper.GUI
Partial Class GH_DocumentEditor
    Inherits System.Windows.Forms.Form

    Friend WithEvents OpenButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator21 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SaveButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents PreviewOffButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents WireframeButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ShadedButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents SelectedPreviewButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents ToolStripSeparator23 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents NamedViewsButton As System.Windows.Forms.ToolStripSplitButton
    Friend WithEvents btnViewDropDownFill As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuZoom As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuModifySelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuWireframePreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSelectedOnlyPreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDocumentFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SketchButton As System.Windows.Forms.ToolStripButton
    Friend WithEvents mnuToggleEnableSelection As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents btnZoomOnPreview As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator4 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuCreate As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuFullNames As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuUpgradeComponents As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PreviewMeshButton As System.Windows.Forms.ToolStripDropDownButton
    Friend WithEvents ToolStripSeparator11 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents PreviewNoMeshingButton As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PreviewLowQualityButton As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PreviewHighQualityButton As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PreviewDocumentQualityButton As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents PreviewCustomQualityButton As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditCustomQualityButton As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPreviewMeshSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDisablePreviewMeshing As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuLowQualityMeshing As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuHighQualityMeshing As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDocumentMeshQuality As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCustomMeshQuality As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator22 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents mnuEditCustomMeshQuality As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuAutoSaveFolder As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDisplay As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPreviewPointFlavour As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPointStyleSimple As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPointStyleCircle As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuPointStyleX As System.Windows.Forms.ToolStripMenuItem

End Class
End Namespace
