Namespace Grasshopper.GUI
Partial Class GH_DocumentEditor
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GH_DocumentEditor))
        Me.MRUMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuRecentFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusBar = New System.Windows.Forms.StatusStrip()
        Me.lblMessage = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblVersion = New System.Windows.Forms.ToolStripStatusLabel()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.Canvas = New Grasshopper.GUI.Canvas.GH_Canvas()
        Me.CanvasToolbar = New Grasshopper.GUI.GH_Toolstrip()
        Me.OpenButton = New System.Windows.Forms.ToolStripButton()
        Me.SaveButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator21 = New System.Windows.Forms.ToolStripSeparator()
        Me.ZoomComboBox = New System.Windows.Forms.ToolStripComboBox()
        Me.ZoomExtentsButton = New System.Windows.Forms.ToolStripSplitButton()
        Me.btnZoomSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnZoomUpperLeft = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnZoomUpperRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnZoomLowerLeft = New System.Windows.Forms.ToolStripMenuItem()
        Me.btnZoomLowerRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator4 = New System.Windows.Forms.ToolStripSeparator()
        Me.btnZoomOnPreview = New System.Windows.Forms.ToolStripMenuItem()
        Me.NamedViewsButton = New System.Windows.Forms.ToolStripSplitButton()
        Me.btnViewDropDownFill = New System.Windows.Forms.ToolStripMenuItem()
        Me.SketchButton = New System.Windows.Forms.ToolStripButton()
        Me.PreviewMeshButton = New System.Windows.Forms.ToolStripDropDownButton()
        Me.PreviewNoMeshingButton = New System.Windows.Forms.ToolStripMenuItem()
        Me.PreviewLowQualityButton = New System.Windows.Forms.ToolStripMenuItem()
        Me.PreviewHighQualityButton = New System.Windows.Forms.ToolStripMenuItem()
        Me.PreviewDocumentQualityButton = New System.Windows.Forms.ToolStripMenuItem()
        Me.PreviewCustomQualityButton = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditCustomQualityButton = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator17 = New System.Windows.Forms.ToolStripSeparator()
        Me.BumpPreviewButton = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator11 = New System.Windows.Forms.ToolStripSeparator()
        Me.PreviewSettingsButton = New System.Windows.Forms.ToolStripButton()
        Me.SelectedPreviewButton = New System.Windows.Forms.ToolStripButton()
        Me.PreviewBoundaryButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator23 = New System.Windows.Forms.ToolStripSeparator()
        Me.ShadedButton = New System.Windows.Forms.ToolStripButton()
        Me.WireframeButton = New System.Windows.Forms.ToolStripButton()
        Me.PreviewOffButton = New System.Windows.Forms.ToolStripButton()
        Me.ToolStripSeparator20 = New System.Windows.Forms.ToolStripSeparator()
        Me.CanvasSplitter = New Grasshopper.GUI.GH_Splitter()
        Me.Ribbon = New Grasshopper.GUI.Ribbon.GH_Ribbon()
        Me.MainMenu = New Grasshopper.GUI.GH_MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNewDocument = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenDocument = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator25 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSaveDocument = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveDocumentAs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSaveCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExportQuick = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuExportHiRes = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDocumentProperties = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator8 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCreateUserObject = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuInsertCluster = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRibbonTabIcons = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator34 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuDocumentFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSpecialFolders = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGHAFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSettingsFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUserObjectFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAutoSaveFolder = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator7 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPreferences = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClose = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuEdit = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUndo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRedo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUndoServer = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator3 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCut = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCopy = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPaste = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPasteInPlace = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPasteInCenter = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDelete = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator31 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSelectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeselectAll = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuInvertSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuModifySelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGrowSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGrowUpstream = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGrowDownstream = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator10 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuShiftUpstream = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuShiftDownstream = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuArrange = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPutToBack = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBringToFront = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMoveBackwards = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuMoveForwards = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator19 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuAlignSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator5 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuGroupSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUngroupSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClusterSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator30 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuFind = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCreate = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuResetCanvas = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRemoteControlPanel = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuShowCanvasToolbar = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCategoryPanels = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDrawSeparators = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDrawAllComponents = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDataViewer = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuShowTooltip = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuObjectBrowser = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator12 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuStoreCurrentView = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRestoreView = New System.Windows.Forms.ToolStripMenuItem()
        Me.NoNamedViewsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuZoom = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuZoomSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuZoomExtents = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFocusUpperLeft = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFocusUpperRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFocusLowerLeft = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFocusLowerRight = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRhinoZoomSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator18 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuCanvasFps = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDocumentInfo = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDisplay = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDrawIcons = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDrawFancyWires = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuFullNames = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator6 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPreviewMeshSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDisablePreviewMeshing = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLowQualityMeshing = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHighQualityMeshing = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDocumentMeshQuality = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuCustomMeshQuality = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator22 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEditCustomMeshQuality = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuNoPreview = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuWireframePreview = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuShadedPreview = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSelectedOnlyPreview = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPreviewSettings = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator14 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPreviewPointFlavour = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPointStyleSimple = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPointStyleCircle = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPointStyleX = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPlaneRadius = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDrawMeshEdges = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGumballs = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuOpenGLSprites = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator2 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuWidgets = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBlankWidgetItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuSolution = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRecompute = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClear = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDisableSolver = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuClearIgnoreList = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuUpgradeComponents = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuBakeSelected = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator16 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuSaveState = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuRestoreState = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDeleteState = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator15 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPreviewOn = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuPreviewOff = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTogglePreview = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator24 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuEnableSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDisableSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuToggleEnableSelection = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuTutorialFiles = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuGrasshopperGroup = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuLearnGrasshopper = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuComponentReference = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator9 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuExportHelp = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDownloadSDKDocs = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator28 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuVersionHistory = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuAbout = New System.Windows.Forms.ToolStripMenuItem()
        Me.mnuDocuments = New System.Windows.Forms.ToolStripMenuItem()
        Me.sepFps = New System.Windows.Forms.ToolStripSeparator()
        Me.ToolStripSeparator33 = New System.Windows.Forms.ToolStripSeparator()
        Me.mnuPreviewBoundary = New System.Windows.Forms.ToolStripMenuItem()
        Me.StatusBar.SuspendLayout()
        Me.Panel1.SuspendLayout()
        Me.CanvasToolbar.SuspendLayout()
        Me.MainMenu.SuspendLayout()
        Me.SuspendLayout()
        '
        'MRUMenu
        '
        Me.MRUMenu.AutoSize = False
        Me.MRUMenu.ImageScalingSize = New System.Drawing.Size(32, 32)
        Me.MRUMenu.Name = "mnuMRU"
        Me.MRUMenu.OwnerItem = Me.mnuRecentFiles
        Me.MRUMenu.ShowImageMargin = False
        Me.MRUMenu.ShowItemToolTips = False
        Me.MRUMenu.Size = New System.Drawing.Size(250, 450)
        '
        'mnuRecentFiles
        '
        Me.mnuRecentFiles.DropDown = Me.MRUMenu
        Me.mnuRecentFiles.Name = "mnuRecentFiles"
        Me.mnuRecentFiles.Size = New System.Drawing.Size(523, 44)
        Me.mnuRecentFiles.Text = "Recent Files"
        Me.mnuRecentFiles.ToolTipText = "Display a list of recently accessed files"
        '
        'StatusBar
        '
        Me.StatusBar.GripMargin = New System.Windows.Forms.Padding(0)
        Me.StatusBar.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.StatusBar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblMessage, Me.lblVersion})
        Me.StatusBar.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.StatusBar.Location = New System.Drawing.Point(0, 2002)
        Me.StatusBar.Name = "StatusBar"
        Me.StatusBar.Padding = New System.Windows.Forms.Padding(4, 0, 56, 0)
        Me.StatusBar.Size = New System.Drawing.Size(2744, 42)
        Me.StatusBar.TabIndex = 4
        '
        'lblMessage
        '
        Me.lblMessage.BorderStyle = System.Windows.Forms.Border3DStyle.Etched
        Me.lblMessage.ImageAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.lblMessage.Margin = New System.Windows.Forms.Padding(2, 2, 2, 0)
        Me.lblMessage.Name = "lblMessage"
        Me.lblMessage.Size = New System.Drawing.Size(33, 40)
        Me.lblMessage.Spring = True
        Me.lblMessage.Text = "…"
        '
        'lblVersion
        '
        Me.lblVersion.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.lblVersion.Enabled = False
        Me.lblVersion.Name = "lblVersion"
        Me.lblVersion.Size = New System.Drawing.Size(124, 32)
        Me.lblVersion.Text = "<version>"
        Me.lblVersion.ToolTipText = "Grasshopper version"
        '
        'Panel1
        '
        Me.Panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel1.Controls.Add(Me.Canvas)
        Me.Panel1.Controls.Add(Me.CanvasToolbar)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel1.Location = New System.Drawing.Point(0, 458)
        Me.Panel1.Margin = New System.Windows.Forms.Padding(12)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(2744, 1544)
        Me.Panel1.TabIndex = 9
        '
        'Canvas
        '
        Me.Canvas.AccessibleRole = System.Windows.Forms.AccessibleRole.Pane
        Me.Canvas.ActiveInteraction = Nothing
        Me.Canvas.ActiveObject = Nothing
        Me.Canvas.ActiveWidget = Nothing
        Me.Canvas.AllowDrop = True
        Me.Canvas.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Canvas.Document = Nothing
        Me.Canvas.Location = New System.Drawing.Point(0, 40)
        Me.Canvas.Margin = New System.Windows.Forms.Padding(12)
        Me.Canvas.ModifiersEnabled = True
        Me.Canvas.Name = "Canvas"
        Me.Canvas.RecordPreviewBoundary = False
        Me.Canvas.Size = New System.Drawing.Size(2740, 1500)
        Me.Canvas.TabIndex = 0
        Me.Canvas.ValidGraphics = True
        '
        'CanvasToolbar
        '
        Me.CanvasToolbar.ClickThrough = True
        Me.CanvasToolbar.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.CanvasToolbar.ImageScalingSize = New System.Drawing.Size(24, 24)
        Me.CanvasToolbar.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.OpenButton, Me.SaveButton, Me.ToolStripSeparator21, Me.ZoomComboBox, Me.ZoomExtentsButton, Me.NamedViewsButton, Me.SketchButton, Me.PreviewMeshButton, Me.ToolStripSeparator11, Me.PreviewSettingsButton, Me.SelectedPreviewButton, Me.PreviewBoundaryButton, Me.ToolStripSeparator23, Me.ShadedButton, Me.WireframeButton, Me.PreviewOffButton})
        Me.CanvasToolbar.Location = New System.Drawing.Point(0, 0)
        Me.CanvasToolbar.Name = "CanvasToolbar"
        Me.CanvasToolbar.Padding = New System.Windows.Forms.Padding(0)
        Me.CanvasToolbar.Size = New System.Drawing.Size(2740, 40)
        Me.CanvasToolbar.Stretch = True
        Me.CanvasToolbar.TabIndex = 12
        Me.CanvasToolbar.Text = "GH_Toolstrip1"
        '
        'OpenButton
        '
        Me.OpenButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.OpenButton.Image = My.Resources.Res_CanvasToolbar.OpenFile_24x24
        Me.OpenButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.OpenButton.Name = "OpenButton"
        Me.OpenButton.Size = New System.Drawing.Size(46, 34)
        Me.OpenButton.Text = "Open"
        Me.OpenButton.ToolTipText = "Open a gh or ghx file"
        '
        'SaveButton
        '
        Me.SaveButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SaveButton.Image = My.Resources.Res_CanvasToolbar.SaveFile_24x24
        Me.SaveButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SaveButton.Margin = New System.Windows.Forms.Padding(2, 1, 0, 2)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(46, 37)
        Me.SaveButton.Text = "Open"
        Me.SaveButton.ToolTipText = "Save the current file"
        '
        'ToolStripSeparator21
        '
        Me.ToolStripSeparator21.Margin = New System.Windows.Forms.Padding(2, 0, 0, 0)
        Me.ToolStripSeparator21.Name = "ToolStripSeparator21"
        Me.ToolStripSeparator21.Size = New System.Drawing.Size(6, 40)
        '
        'ZoomComboBox
        '
        Me.ZoomComboBox.AutoSize = False
        Me.ZoomComboBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ZoomComboBox.Items.AddRange(New Object() {"5% ", "10% ", "25% ", "50% ", "100% ", "150% ", "200% ", "500% "})
        Me.ZoomComboBox.Margin = New System.Windows.Forms.Padding(2, 0, 1, 0)
        Me.ZoomComboBox.MaxLength = 5
        Me.ZoomComboBox.Name = "ZoomComboBox"
        Me.ZoomComboBox.Size = New System.Drawing.Size(268, 40)
        Me.ZoomComboBox.Text = "100% "
        Me.ZoomComboBox.ToolTipText = "Zoom factor"
        '
        'ZoomExtentsButton
        '
        Me.ZoomExtentsButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ZoomExtentsButton.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnZoomSelected, Me.btnZoomUpperLeft, Me.btnZoomUpperRight, Me.btnZoomLowerLeft, Me.btnZoomLowerRight, Me.ToolStripSeparator4, Me.btnZoomOnPreview})
        Me.ZoomExtentsButton.Image = My.Resources.Res_CanvasToolbar.ZoomAllObjects_20x20
        Me.ZoomExtentsButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ZoomExtentsButton.Margin = New System.Windows.Forms.Padding(2, 1, 0, 2)
        Me.ZoomExtentsButton.Name = "ZoomExtentsButton"
        Me.ZoomExtentsButton.Size = New System.Drawing.Size(51, 37)
        Me.ZoomExtentsButton.Text = "Focus on All objects"
        Me.ZoomExtentsButton.ToolTipText = "View entire document"
        '
        'btnZoomSelected
        '
        Me.btnZoomSelected.Image = My.Resources.Res_CanvasToolbar.ZoomSelectedObjects_20x20
        Me.btnZoomSelected.Name = "btnZoomSelected"
        Me.btnZoomSelected.Size = New System.Drawing.Size(380, 44)
        Me.btnZoomSelected.Text = "Zoom Selected"
        Me.btnZoomSelected.ToolTipText = "View all selected objects"
        '
        'btnZoomUpperLeft
        '
        Me.btnZoomUpperLeft.Image = My.Resources.Res_CanvasToolbar.Focus_UpperLeft_20x20
        Me.btnZoomUpperLeft.Name = "btnZoomUpperLeft"
        Me.btnZoomUpperLeft.Size = New System.Drawing.Size(380, 44)
        Me.btnZoomUpperLeft.Text = "Focus on Upper Left"
        Me.btnZoomUpperLeft.ToolTipText = "View upper left corner of document"
        '
        'btnZoomUpperRight
        '
        Me.btnZoomUpperRight.Image = My.Resources.Res_CanvasToolbar.Focus_UpperRight_20x20
        Me.btnZoomUpperRight.Name = "btnZoomUpperRight"
        Me.btnZoomUpperRight.Size = New System.Drawing.Size(380, 44)
        Me.btnZoomUpperRight.Text = "Focus on Upper Right"
        Me.btnZoomUpperRight.ToolTipText = "View upper right corner of document"
        '
        'btnZoomLowerLeft
        '
        Me.btnZoomLowerLeft.Image = My.Resources.Res_CanvasToolbar.Focus_LowerLeft_20x20
        Me.btnZoomLowerLeft.Name = "btnZoomLowerLeft"
        Me.btnZoomLowerLeft.Size = New System.Drawing.Size(380, 44)
        Me.btnZoomLowerLeft.Text = "Focus on Lower Left"
        Me.btnZoomLowerLeft.ToolTipText = "View lower left corner of document"
        '
        'btnZoomLowerRight
        '
        Me.btnZoomLowerRight.Image = My.Resources.Res_CanvasToolbar.Focus_LowerRight_20x20
        Me.btnZoomLowerRight.Name = "btnZoomLowerRight"
        Me.btnZoomLowerRight.Size = New System.Drawing.Size(380, 44)
        Me.btnZoomLowerRight.Text = "Focus on Lower Right"
        Me.btnZoomLowerRight.ToolTipText = "View lower right corner of document"
        '
        'ToolStripSeparator4
        '
        Me.ToolStripSeparator4.Name = "ToolStripSeparator4"
        Me.ToolStripSeparator4.Size = New System.Drawing.Size(377, 6)
        '
        'btnZoomOnPreview
        '
        Me.btnZoomOnPreview.Image = My.Resources.Res_MainMenu.ZoomOnPreview_20x20
        Me.btnZoomOnPreview.Name = "btnZoomOnPreview"
        Me.btnZoomOnPreview.Size = New System.Drawing.Size(380, 44)
        Me.btnZoomOnPreview.Text = "Zoom on Preview"
        Me.btnZoomOnPreview.ToolTipText = "Focus on the selected preview geometry"
        '
        'NamedViewsButton
        '
        Me.NamedViewsButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.NamedViewsButton.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.btnViewDropDownFill})
        Me.NamedViewsButton.Image = My.Resources.Res_CanvasToolbar.NamedView_24x24
        Me.NamedViewsButton.Margin = New System.Windows.Forms.Padding(2, 1, 0, 2)
        Me.NamedViewsButton.Name = "NamedViewsButton"
        Me.NamedViewsButton.Size = New System.Drawing.Size(51, 37)
        Me.NamedViewsButton.Text = "Add View"
        Me.NamedViewsButton.ToolTipText = "Add named view…"
        '
        'btnViewDropDownFill
        '
        Me.btnViewDropDownFill.Name = "btnViewDropDownFill"
        Me.btnViewDropDownFill.Size = New System.Drawing.Size(325, 44)
        Me.btnViewDropDownFill.Text = "Drop-down filler"
        '
        'SketchButton
        '
        Me.SketchButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SketchButton.Image = My.Resources.Res_CanvasToolbar.Sketch_24x24
        Me.SketchButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SketchButton.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.SketchButton.Name = "SketchButton"
        Me.SketchButton.Size = New System.Drawing.Size(46, 37)
        Me.SketchButton.Text = "Sketch"
        Me.SketchButton.ToolTipText = "Create a new sketch object"
        '
        'PreviewMeshButton
        '
        Me.PreviewMeshButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.PreviewMeshButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PreviewMeshButton.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.PreviewNoMeshingButton, Me.PreviewLowQualityButton, Me.PreviewHighQualityButton, Me.PreviewDocumentQualityButton, Me.PreviewCustomQualityButton, Me.EditCustomQualityButton, Me.ToolStripSeparator17, Me.BumpPreviewButton})
        Me.PreviewMeshButton.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshSmooth_24x24
        Me.PreviewMeshButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PreviewMeshButton.Name = "PreviewMeshButton"
        Me.PreviewMeshButton.Size = New System.Drawing.Size(46, 34)
        Me.PreviewMeshButton.Text = "Preview Mesh Quality"
        '
        'PreviewNoMeshingButton
        '
        Me.PreviewNoMeshingButton.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshNone_24x24
        Me.PreviewNoMeshingButton.Name = "PreviewNoMeshingButton"
        Me.PreviewNoMeshingButton.Size = New System.Drawing.Size(379, 44)
        Me.PreviewNoMeshingButton.Text = "Disable Meshing"
        Me.PreviewNoMeshingButton.ToolTipText = "Do not compute preview meshes"
        '
        'PreviewLowQualityButton
        '
        Me.PreviewLowQualityButton.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshCoarse_24x24
        Me.PreviewLowQualityButton.Name = "PreviewLowQualityButton"
        Me.PreviewLowQualityButton.Size = New System.Drawing.Size(379, 44)
        Me.PreviewLowQualityButton.Text = "Low Quality"
        Me.PreviewLowQualityButton.ToolTipText = "Fast and coarse preview meshing"
        '
        'PreviewHighQualityButton
        '
        Me.PreviewHighQualityButton.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshSmooth_24x24
        Me.PreviewHighQualityButton.Name = "PreviewHighQualityButton"
        Me.PreviewHighQualityButton.Size = New System.Drawing.Size(379, 44)
        Me.PreviewHighQualityButton.Text = "High Quality"
        Me.PreviewHighQualityButton.ToolTipText = "Slow and smooth preview meshing"
        '
        'PreviewDocumentQualityButton
        '
        Me.PreviewDocumentQualityButton.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshDocument_24x24
        Me.PreviewDocumentQualityButton.Name = "PreviewDocumentQualityButton"
        Me.PreviewDocumentQualityButton.Size = New System.Drawing.Size(379, 44)
        Me.PreviewDocumentQualityButton.Text = "Document Quality"
        Me.PreviewDocumentQualityButton.ToolTipText = "Use the Rhino document meshing settings"
        '
        'PreviewCustomQualityButton
        '
        Me.PreviewCustomQualityButton.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshCustom_24x24
        Me.PreviewCustomQualityButton.Name = "PreviewCustomQualityButton"
        Me.PreviewCustomQualityButton.Size = New System.Drawing.Size(379, 44)
        Me.PreviewCustomQualityButton.Text = "Custom Quality"
        Me.PreviewCustomQualityButton.ToolTipText = "Use custom mesh quality"
        '
        'EditCustomQualityButton
        '
        Me.EditCustomQualityButton.Name = "EditCustomQualityButton"
        Me.EditCustomQualityButton.Size = New System.Drawing.Size(379, 44)
        Me.EditCustomQualityButton.Text = "Edit Custom Quality…"
        Me.EditCustomQualityButton.ToolTipText = "Modify the custom mesh quality"
        '
        'ToolStripSeparator17
        '
        Me.ToolStripSeparator17.Name = "ToolStripSeparator17"
        Me.ToolStripSeparator17.Size = New System.Drawing.Size(376, 6)
        '
        'BumpPreviewButton
        '
        Me.BumpPreviewButton.Image = My.Resources.Res_CanvasToolbar.Preview_BumpZBuffer_24x24
        Me.BumpPreviewButton.Name = "BumpPreviewButton"
        Me.BumpPreviewButton.Size = New System.Drawing.Size(379, 44)
        Me.BumpPreviewButton.Text = "Bump Preview"
        Me.BumpPreviewButton.ToolTipText = "When checked, points and curves will be drawn slightly closer than they actually " &
    "are"
        '
        'ToolStripSeparator11
        '
        Me.ToolStripSeparator11.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripSeparator11.Name = "ToolStripSeparator11"
        Me.ToolStripSeparator11.Size = New System.Drawing.Size(6, 40)
        '
        'PreviewSettingsButton
        '
        Me.PreviewSettingsButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.PreviewSettingsButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PreviewSettingsButton.Image = My.Resources.Res_CanvasToolbar.Preview_Settings_24x24
        Me.PreviewSettingsButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PreviewSettingsButton.Name = "PreviewSettingsButton"
        Me.PreviewSettingsButton.Size = New System.Drawing.Size(46, 34)
        Me.PreviewSettingsButton.Text = "Document preview settings…"
        '
        'SelectedPreviewButton
        '
        Me.SelectedPreviewButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.SelectedPreviewButton.Checked = True
        Me.SelectedPreviewButton.CheckState = System.Windows.Forms.CheckState.Checked
        Me.SelectedPreviewButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.SelectedPreviewButton.Image = My.Resources.Res_CanvasToolbar.Preview_Selected_Filter_24x24
        Me.SelectedPreviewButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.SelectedPreviewButton.Name = "SelectedPreviewButton"
        Me.SelectedPreviewButton.Size = New System.Drawing.Size(46, 34)
        Me.SelectedPreviewButton.Text = "Selected"
        Me.SelectedPreviewButton.ToolTipText = "Only draw preview geometry for selected objects"
        '
        'PreviewBoundaryButton
        '
        Me.PreviewBoundaryButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.PreviewBoundaryButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PreviewBoundaryButton.Image = My.Resources.Res_CanvasToolbar.Preview_Boundary_24x24
        Me.PreviewBoundaryButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PreviewBoundaryButton.Name = "PreviewBoundaryButton"
        Me.PreviewBoundaryButton.Size = New System.Drawing.Size(46, 34)
        Me.PreviewBoundaryButton.Text = "Boundary"
        Me.PreviewBoundaryButton.ToolTipText = "Draw a preview boundary on the canvas to exclude objects." & System.Environment.NewLine & "Press ESCAPE to remove any existing boundary."
        '
        'ToolStripSeparator23
        '
        Me.ToolStripSeparator23.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ToolStripSeparator23.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.ToolStripSeparator23.Name = "ToolStripSeparator23"
        Me.ToolStripSeparator23.Size = New System.Drawing.Size(6, 40)
        '
        'ShadedButton
        '
        Me.ShadedButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.ShadedButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.ShadedButton.Image = My.Resources.Res_CanvasToolbar.Preview_Shaded_24x24
        Me.ShadedButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.ShadedButton.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.ShadedButton.Name = "ShadedButton"
        Me.ShadedButton.Size = New System.Drawing.Size(46, 37)
        Me.ShadedButton.Text = "Shaded"
        Me.ShadedButton.ToolTipText = "Draw shaded preview geometry"
        '
        'WireframeButton
        '
        Me.WireframeButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.WireframeButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.WireframeButton.Image = My.Resources.Res_CanvasToolbar.Preview_Wireframe_24x24
        Me.WireframeButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.WireframeButton.Margin = New System.Windows.Forms.Padding(1, 1, 0, 2)
        Me.WireframeButton.Name = "WireframeButton"
        Me.WireframeButton.Size = New System.Drawing.Size(46, 37)
        Me.WireframeButton.Text = "Wireframe"
        Me.WireframeButton.ToolTipText = "Draw wireframe preview geometry"
        '
        'PreviewOffButton
        '
        Me.PreviewOffButton.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.PreviewOffButton.Checked = True
        Me.PreviewOffButton.CheckState = System.Windows.Forms.CheckState.Checked
        Me.PreviewOffButton.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.PreviewOffButton.Image = My.Resources.Res_CanvasToolbar.Preview_Off_24x24
        Me.PreviewOffButton.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.PreviewOffButton.Name = "PreviewOffButton"
        Me.PreviewOffButton.Size = New System.Drawing.Size(46, 34)
        Me.PreviewOffButton.Text = "Preview Off"
        Me.PreviewOffButton.ToolTipText = "Don't draw any preview geometry"
        '
        'ToolStripSeparator20
        '
        Me.ToolStripSeparator20.Margin = New System.Windows.Forms.Padding(5, 0, 5, 0)
        Me.ToolStripSeparator20.Name = "ToolStripSeparator20"
        Me.ToolStripSeparator20.Size = New System.Drawing.Size(6, 31)
        '
        'CanvasSplitter
        '
        Me.CanvasSplitter.Cursor = System.Windows.Forms.Cursors.HSplit
        Me.CanvasSplitter.Dock = System.Windows.Forms.DockStyle.Top
        Me.CanvasSplitter.Location = New System.Drawing.Point(0, 439)
        Me.CanvasSplitter.Margin = New System.Windows.Forms.Padding(24, 23, 24, 23)
        Me.CanvasSplitter.MaxSize = 200
        Me.CanvasSplitter.MinSize = 50
        Me.CanvasSplitter.Name = "CanvasSplitter"
        Me.CanvasSplitter.Size = New System.Drawing.Size(2744, 19)
        Me.CanvasSplitter.TabIndex = 4
        '
        'Ribbon
        '
        Me.Ribbon.AccessibleRole = System.Windows.Forms.AccessibleRole.PageTab
        Me.Ribbon.ActiveObject = Nothing
        Me.Ribbon.ActiveTab = Nothing
        Me.Ribbon.ActiveTabIndex = -1
        Me.Ribbon.ActiveTabName = ""
        Me.Ribbon.AllowDrop = True
        Me.Ribbon.Dock = System.Windows.Forms.DockStyle.Top
        Me.Ribbon.Location = New System.Drawing.Point(0, 54)
        Me.Ribbon.Margin = New System.Windows.Forms.Padding(24, 23, 24, 23)
        Me.Ribbon.Name = "Ribbon"
        Me.Ribbon.Size = New System.Drawing.Size(2744, 385)
        Me.Ribbon.TabIndex = 10
        Me.Ribbon.TooltipDelay = 350
        '
        'MainMenu
        '
        Me.MainMenu.AccessibleRole = System.Windows.Forms.AccessibleRole.MenuBar
        Me.MainMenu.ClickThrough = True
        Me.MainMenu.GripMargin = New System.Windows.Forms.Padding(0)
        Me.MainMenu.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.MainMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuEdit, Me.mnuView, Me.mnuDisplay, Me.mnuSolution, Me.mnuHelp, Me.mnuDocuments})
        Me.MainMenu.Location = New System.Drawing.Point(0, 0)
        Me.MainMenu.Name = "MainMenu"
        Me.MainMenu.Padding = New System.Windows.Forms.Padding(8, 8, 0, 8)
        Me.MainMenu.Size = New System.Drawing.Size(2744, 54)
        Me.MainMenu.TabIndex = 11
        Me.MainMenu.Text = "MainMenu"
        '
        'mnuFile
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuNewDocument, Me.mnuOpenDocument, Me.mnuRecentFiles, Me.ToolStripSeparator25, Me.mnuSaveDocument, Me.mnuSaveDocumentAs, Me.mnuSaveCopy, Me.ToolStripSeparator1, Me.mnuExportQuick, Me.mnuExportHiRes, Me.mnuDocumentProperties, Me.ToolStripSeparator8, Me.mnuCreateUserObject, Me.mnuInsertCluster, Me.ToolStripSeparator34, Me.mnuDocumentFolder, Me.mnuSpecialFolders, Me.ToolStripSeparator7, Me.mnuPreferences, Me.mnuClose})
        Me.mnuFile.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuFile.Name = "mnuFile"
        Me.mnuFile.Size = New System.Drawing.Size(72, 38)
        Me.mnuFile.Text = "File"
        '
        'mnuNewDocument
        '
        Me.mnuNewDocument.Image = My.Resources.Res_MainMenu.NewFile_20x20
        Me.mnuNewDocument.Name = "mnuNewDocument"
        Me.mnuNewDocument.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.N), System.Windows.Forms.Keys)
        Me.mnuNewDocument.Size = New System.Drawing.Size(523, 44)
        Me.mnuNewDocument.Text = "New Document"
        Me.mnuNewDocument.ToolTipText = "Create a new Grasshopper document"
        '
        'mnuOpenDocument
        '
        Me.mnuOpenDocument.Image = My.Resources.Res_MainMenu.Open_20x20
        Me.mnuOpenDocument.Name = "mnuOpenDocument"
        Me.mnuOpenDocument.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.O), System.Windows.Forms.Keys)
        Me.mnuOpenDocument.Size = New System.Drawing.Size(523, 44)
        Me.mnuOpenDocument.Text = "Open Document…"
        Me.mnuOpenDocument.ToolTipText = "Open an existing Grasshopper document"
        '
        'ToolStripSeparator25
        '
        Me.ToolStripSeparator25.Name = "ToolStripSeparator25"
        Me.ToolStripSeparator25.Size = New System.Drawing.Size(520, 6)
        '
        'mnuSaveDocument
        '
        Me.mnuSaveDocument.Image = My.Resources.Res_MainMenu.Save_20x20
        Me.mnuSaveDocument.Name = "mnuSaveDocument"
        Me.mnuSaveDocument.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.mnuSaveDocument.Size = New System.Drawing.Size(523, 44)
        Me.mnuSaveDocument.Text = "Save Document"
        Me.mnuSaveDocument.ToolTipText = "Save the currently active document"
        '
        'mnuSaveDocumentAs
        '
        Me.mnuSaveDocumentAs.Image = My.Resources.Res_MainMenu.SaveAs_20x20
        Me.mnuSaveDocumentAs.Name = "mnuSaveDocumentAs"
        Me.mnuSaveDocumentAs.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.mnuSaveDocumentAs.Size = New System.Drawing.Size(523, 44)
        Me.mnuSaveDocumentAs.Text = "Save Document As…"
        Me.mnuSaveDocumentAs.ToolTipText = "Save the currently active document under a different name"
        '
        'mnuSaveCopy
        '
        Me.mnuSaveCopy.Name = "mnuSaveCopy"
        Me.mnuSaveCopy.ShortcutKeys = CType(((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.Control) _
            Or System.Windows.Forms.Keys.S), System.Windows.Forms.Keys)
        Me.mnuSaveCopy.Size = New System.Drawing.Size(523, 44)
        Me.mnuSaveCopy.Text = "Save Backup"
        Me.mnuSaveCopy.ToolTipText = "Save a time-stamped copy of the current document"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(520, 6)
        '
        'mnuExportQuick
        '
        Me.mnuExportQuick.Image = My.Resources.Res_MainMenu.ExportQuickImage_20x20
        Me.mnuExportQuick.Name = "mnuExportQuick"
        Me.mnuExportQuick.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.Q), System.Windows.Forms.Keys)
        Me.mnuExportQuick.Size = New System.Drawing.Size(523, 44)
        Me.mnuExportQuick.Text = "Export Quick Image..."
        Me.mnuExportQuick.ToolTipText = "Export the Canvas as an image"
        '
        'mnuExportHiRes
        '
        Me.mnuExportHiRes.Image = My.Resources.Res_MainMenu.ExportHighResolution_20x20
        Me.mnuExportHiRes.Name = "mnuExportHiRes"
        Me.mnuExportHiRes.Size = New System.Drawing.Size(523, 44)
        Me.mnuExportHiRes.Text = "Export Hi-Res Image…"
        Me.mnuExportHiRes.ToolTipText = "Export the current document as a high-resolution image"
        '
        'mnuDocumentProperties
        '
        Me.mnuDocumentProperties.Name = "mnuDocumentProperties"
        Me.mnuDocumentProperties.Size = New System.Drawing.Size(523, 44)
        Me.mnuDocumentProperties.Text = "Document Properties…"
        '
        'ToolStripSeparator8
        '
        Me.ToolStripSeparator8.Name = "ToolStripSeparator8"
        Me.ToolStripSeparator8.Size = New System.Drawing.Size(520, 6)
        '
        'mnuCreateUserObject
        '
        Me.mnuCreateUserObject.Name = "mnuCreateUserObject"
        Me.mnuCreateUserObject.Size = New System.Drawing.Size(523, 44)
        Me.mnuCreateUserObject.Text = "Create User Object…"
        '
        'mnuInsertCluster
        '
        Me.mnuInsertCluster.Name = "mnuInsertCluster"
        Me.mnuInsertCluster.ToolTipText = "Insert a cluster from a *.ghcluster file into the current document." & System.Environment.NewLine & " Drag the file directly onto the canvas if yo" &
    "u want control over placement."
        Me.mnuInsertCluster.Size = New System.Drawing.Size(523, 44)
        Me.mnuInsertCluster.Text = "Insert Cluster Into File…"
        '
        'mnuRibbonTabIcons
        '
        Me.mnuRibbonTabIcons.Image = My.Resources.Res_MainMenu.RibbonLayout_20x20
        Me.mnuRibbonTabIcons.Name = "mnuRibbonTabIcons"
        Me.mnuRibbonTabIcons.Size = New System.Drawing.Size(523, 44)
        Me.mnuRibbonTabIcons.Text = "Ribbon Tab Icons"
        '
        'ToolStripSeparator34
        '
        Me.ToolStripSeparator34.Name = "ToolStripSeparator34"
        Me.ToolStripSeparator34.Size = New System.Drawing.Size(520, 6)
        '
        'mnuDocumentFolder
        '
        Me.mnuDocumentFolder.Image = My.Resources.Res_MainMenu.SpecialFolder_20x20
        Me.mnuDocumentFolder.Name = "mnuDocumentFolder"
        Me.mnuDocumentFolder.Size = New System.Drawing.Size(523, 44)
        Me.mnuDocumentFolder.Text = "Show In Folder"
        Me.mnuDocumentFolder.ToolTipText = "Open the folder containing the current document"
        '
        'mnuSpecialFolders
        '
        Me.mnuSpecialFolders.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuGHAFolder, Me.mnuSettingsFolder, Me.mnuUserObjectFolder, Me.mnuAutoSaveFolder})
        Me.mnuSpecialFolders.Image = My.Resources.Res_MainMenu.SpecialFolder_20x20
        Me.mnuSpecialFolders.Name = "mnuSpecialFolders"
        Me.mnuSpecialFolders.Size = New System.Drawing.Size(523, 44)
        Me.mnuSpecialFolders.Text = "Special Folders"
        Me.mnuSpecialFolders.ToolTipText = "Provides access to important Grasshopper folders"
        '
        'mnuGHAFolder
        '
        Me.mnuGHAFolder.Image = My.Resources.Res_MainMenu.SpecialFolder_20x20
        Me.mnuGHAFolder.Name = "mnuGHAFolder"
        Me.mnuGHAFolder.Size = New System.Drawing.Size(360, 44)
        Me.mnuGHAFolder.Text = "Components Folder"
        Me.mnuGHAFolder.ToolTipText = "Open the folder that contains 3rd party Component Libraries"
        '
        'mnuSettingsFolder
        '
        Me.mnuSettingsFolder.Image = My.Resources.Res_MainMenu.SpecialFolder_20x20
        Me.mnuSettingsFolder.Name = "mnuSettingsFolder"
        Me.mnuSettingsFolder.Size = New System.Drawing.Size(360, 44)
        Me.mnuSettingsFolder.Text = "Settings Folder"
        Me.mnuSettingsFolder.ToolTipText = "Open the folder that contains all the Grasshopper user settings"
        '
        'mnuUserObjectFolder
        '
        Me.mnuUserObjectFolder.Image = My.Resources.Res_MainMenu.SpecialFolder_20x20
        Me.mnuUserObjectFolder.Name = "mnuUserObjectFolder"
        Me.mnuUserObjectFolder.Size = New System.Drawing.Size(360, 44)
        Me.mnuUserObjectFolder.Text = "User Object Folder"
        Me.mnuUserObjectFolder.ToolTipText = "Open the folder that contains all the User Objects"
        '
        'mnuAutoSaveFolder
        '
        Me.mnuAutoSaveFolder.Image = My.Resources.Res_MainMenu.SpecialFolder_20x20
        Me.mnuAutoSaveFolder.Name = "mnuAutoSaveFolder"
        Me.mnuAutoSaveFolder.Size = New System.Drawing.Size(360, 44)
        Me.mnuAutoSaveFolder.Text = "AutoSave Folder"
        '
        'ToolStripSeparator7
        '
        Me.ToolStripSeparator7.Name = "ToolStripSeparator7"
        Me.ToolStripSeparator7.Size = New System.Drawing.Size(520, 6)
        '
        'mnuPreferences
        '
        Me.mnuPreferences.Name = "mnuPreferences"
        Me.mnuPreferences.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.P), System.Windows.Forms.Keys)
        Me.mnuPreferences.Size = New System.Drawing.Size(523, 44)
        Me.mnuPreferences.Text = "Preferences…"
        Me.mnuPreferences.ToolTipText = "Show the Grasshopper preferences window"
        '
        'mnuClose
        '
        Me.mnuClose.Name = "mnuClose"
        Me.mnuClose.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.W), System.Windows.Forms.Keys)
        Me.mnuClose.Size = New System.Drawing.Size(523, 44)
        Me.mnuClose.Text = "Close"
        '
        'mnuEdit
        '
        Me.mnuEdit.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuUndo, Me.mnuRedo, Me.mnuUndoServer, Me.ToolStripSeparator3, Me.mnuCut, Me.mnuCopy, Me.mnuPaste, Me.mnuPasteInPlace, Me.mnuPasteInCenter, Me.mnuDelete, Me.ToolStripSeparator31, Me.mnuSelectAll, Me.mnuDeselectAll, Me.mnuInvertSelection, Me.mnuModifySelection, Me.mnuArrange, Me.ToolStripSeparator5, Me.mnuGroupSelection, Me.mnuUngroupSelection, Me.mnuClusterSelection, Me.ToolStripSeparator30, Me.mnuFind, Me.mnuCreate})
        Me.mnuEdit.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuEdit.Name = "mnuEdit"
        Me.mnuEdit.Size = New System.Drawing.Size(75, 38)
        Me.mnuEdit.Text = "Edit"
        '
        'mnuUndo
        '
        Me.mnuUndo.Image = My.Resources.Res_MainMenu.Undo_20x20
        Me.mnuUndo.Name = "mnuUndo"
        Me.mnuUndo.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Z), System.Windows.Forms.Keys)
        Me.mnuUndo.Size = New System.Drawing.Size(457, 44)
        Me.mnuUndo.Text = "Undo"
        '
        'mnuRedo
        '
        Me.mnuRedo.Image = My.Resources.Res_MainMenu.Redo_20x20
        Me.mnuRedo.Name = "mnuRedo"
        Me.mnuRedo.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Y), System.Windows.Forms.Keys)
        Me.mnuRedo.Size = New System.Drawing.Size(457, 44)
        Me.mnuRedo.Text = "Redo"
        '
        'mnuUndoServer
        '
        Me.mnuUndoServer.Name = "mnuUndoServer"
        Me.mnuUndoServer.Size = New System.Drawing.Size(457, 44)
        Me.mnuUndoServer.Text = "Undo Server…"
        Me.mnuUndoServer.Visible = False
        '
        'ToolStripSeparator3
        '
        Me.ToolStripSeparator3.Name = "ToolStripSeparator3"
        Me.ToolStripSeparator3.Size = New System.Drawing.Size(454, 6)
        '
        'mnuCut
        '
        Me.mnuCut.Image = My.Resources.Res_MainMenu.Cut_20x20
        Me.mnuCut.Name = "mnuCut"
        Me.mnuCut.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.X), System.Windows.Forms.Keys)
        Me.mnuCut.Size = New System.Drawing.Size(457, 44)
        Me.mnuCut.Text = "Cut"
        Me.mnuCut.ToolTipText = "Cut the selected objects and place them in the clipboard"
        '
        'mnuCopy
        '
        Me.mnuCopy.Image = My.Resources.Res_MainMenu.Copy_20x20
        Me.mnuCopy.Name = "mnuCopy"
        Me.mnuCopy.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.C), System.Windows.Forms.Keys)
        Me.mnuCopy.Size = New System.Drawing.Size(457, 44)
        Me.mnuCopy.Text = "Copy"
        Me.mnuCopy.ToolTipText = "Copy the selected objects into the clipboard"
        '
        'mnuPaste
        '
        Me.mnuPaste.Image = My.Resources.Res_MainMenu.Paste_20x20
        Me.mnuPaste.Name = "mnuPaste"
        Me.mnuPaste.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.mnuPaste.Size = New System.Drawing.Size(457, 44)
        Me.mnuPaste.Text = "Paste"
        Me.mnuPaste.ToolTipText = "Paste objects from the clipboard"
        '
        'mnuPasteInPlace
        '
        Me.mnuPasteInPlace.Image = My.Resources.Res_MainMenu.PasteInPlace_20x20
        Me.mnuPasteInPlace.Name = "mnuPasteInPlace"
        Me.mnuPasteInPlace.ShortcutKeys = CType(((System.Windows.Forms.Keys.Alt Or System.Windows.Forms.Keys.Control) _
            Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.mnuPasteInPlace.Size = New System.Drawing.Size(457, 44)
        Me.mnuPasteInPlace.Text = "Paste In Place"
        Me.mnuPasteInPlace.ToolTipText = "Paste objects from the clipboard in their original location"
        '
        'mnuPasteInCenter
        '
        Me.mnuPasteInCenter.Image = My.Resources.Res_MainMenu.PasteInCenter_20x20
        Me.mnuPasteInCenter.Name = "mnuPasteInCenter"
        Me.mnuPasteInCenter.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.V), System.Windows.Forms.Keys)
        Me.mnuPasteInCenter.Size = New System.Drawing.Size(457, 44)
        Me.mnuPasteInCenter.Text = "Paste In Center"
        Me.mnuPasteInCenter.ToolTipText = "Paste objects from the clipboard into the center of the canvas"
        '
        'mnuDelete
        '
        Me.mnuDelete.Image = My.Resources.Res_MainMenu.Delete_20x20
        Me.mnuDelete.Name = "mnuDelete"
        Me.mnuDelete.ShortcutKeys = System.Windows.Forms.Keys.Delete
        Me.mnuDelete.Size = New System.Drawing.Size(457, 44)
        Me.mnuDelete.Text = "Delete"
        Me.mnuDelete.ToolTipText = "Delete all selected objects from the active document"
        '
        'ToolStripSeparator31
        '
        Me.ToolStripSeparator31.Name = "ToolStripSeparator31"
        Me.ToolStripSeparator31.Size = New System.Drawing.Size(454, 6)
        '
        'mnuSelectAll
        '
        Me.mnuSelectAll.Name = "mnuSelectAll"
        Me.mnuSelectAll.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.mnuSelectAll.Size = New System.Drawing.Size(457, 44)
        Me.mnuSelectAll.Text = "Select All"
        Me.mnuSelectAll.ToolTipText = "Select all objects in the active document"
        '
        'mnuDeselectAll
        '
        Me.mnuDeselectAll.Name = "mnuDeselectAll"
        Me.mnuDeselectAll.ShortcutKeyDisplayString = "Ctrl+D, Escape"
        Me.mnuDeselectAll.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.D), System.Windows.Forms.Keys)
        Me.mnuDeselectAll.Size = New System.Drawing.Size(457, 44)
        Me.mnuDeselectAll.Text = "Deselect All"
        Me.mnuDeselectAll.ToolTipText = "Deselect all the objects in the active document"
        '
        'mnuInvertSelection
        '
        Me.mnuInvertSelection.Name = "mnuInvertSelection"
        Me.mnuInvertSelection.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.I), System.Windows.Forms.Keys)
        Me.mnuInvertSelection.Size = New System.Drawing.Size(457, 44)
        Me.mnuInvertSelection.Text = "Invert Selection"
        Me.mnuInvertSelection.ToolTipText = "Invert the selected state of all objects in the active document"
        '
        'mnuModifySelection
        '
        Me.mnuModifySelection.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuGrowSelection, Me.mnuGrowUpstream, Me.mnuGrowDownstream, Me.ToolStripSeparator10, Me.mnuShiftUpstream, Me.mnuShiftDownstream})
        Me.mnuModifySelection.Name = "mnuModifySelection"
        Me.mnuModifySelection.Size = New System.Drawing.Size(457, 44)
        Me.mnuModifySelection.Text = "Modify Selection"
        '
        'mnuGrowSelection
        '
        Me.mnuGrowSelection.Name = "mnuGrowSelection"
        Me.mnuGrowSelection.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.A), System.Windows.Forms.Keys)
        Me.mnuGrowSelection.Size = New System.Drawing.Size(534, 44)
        Me.mnuGrowSelection.Text = "Grow Selection"
        Me.mnuGrowSelection.ToolTipText = "Select all inputs and outputs for the current selection"
        '
        'mnuGrowUpstream
        '
        Me.mnuGrowUpstream.Name = "mnuGrowUpstream"
        Me.mnuGrowUpstream.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.Left), System.Windows.Forms.Keys)
        Me.mnuGrowUpstream.Size = New System.Drawing.Size(534, 44)
        Me.mnuGrowUpstream.Text = "Grow Upstream"
        Me.mnuGrowUpstream.ToolTipText = "Select all inputs for the current selection"
        '
        'mnuGrowDownstream
        '
        Me.mnuGrowDownstream.Name = "mnuGrowDownstream"
        Me.mnuGrowDownstream.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.Right), System.Windows.Forms.Keys)
        Me.mnuGrowDownstream.Size = New System.Drawing.Size(534, 44)
        Me.mnuGrowDownstream.Text = "Grow Downstream"
        Me.mnuGrowDownstream.ToolTipText = "Select all outputs for the current selection"
        '
        'ToolStripSeparator10
        '
        Me.ToolStripSeparator10.Name = "ToolStripSeparator10"
        Me.ToolStripSeparator10.Size = New System.Drawing.Size(531, 6)
        '
        'mnuShiftUpstream
        '
        Me.mnuShiftUpstream.Name = "mnuShiftUpstream"
        Me.mnuShiftUpstream.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Left), System.Windows.Forms.Keys)
        Me.mnuShiftUpstream.Size = New System.Drawing.Size(534, 44)
        Me.mnuShiftUpstream.Text = "Shift Upstream"
        Me.mnuShiftUpstream.ToolTipText = "Select the inputs for the current selection"
        '
        'mnuShiftDownstream
        '
        Me.mnuShiftDownstream.Name = "mnuShiftDownstream"
        Me.mnuShiftDownstream.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Right), System.Windows.Forms.Keys)
        Me.mnuShiftDownstream.Size = New System.Drawing.Size(534, 44)
        Me.mnuShiftDownstream.Text = "Shift Downstream"
        Me.mnuShiftDownstream.ToolTipText = "Select all outputs for the current selection"
        '
        'mnuArrange
        '
        Me.mnuArrange.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPutToBack, Me.mnuBringToFront, Me.mnuMoveBackwards, Me.mnuMoveForwards, Me.ToolStripSeparator19, Me.mnuAlignSelection})
        Me.mnuArrange.Name = "mnuArrange"
        Me.mnuArrange.Size = New System.Drawing.Size(457, 44)
        Me.mnuArrange.Text = "Arrange"
        Me.mnuArrange.ToolTipText = "Modify the z-depth of selected objects"
        '
        'mnuPutToBack
        '
        Me.mnuPutToBack.Image = My.Resources.Res_MainMenu.Arrange_MoveToBottom_20x20
        Me.mnuPutToBack.Name = "mnuPutToBack"
        Me.mnuPutToBack.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.B), System.Windows.Forms.Keys)
        Me.mnuPutToBack.Size = New System.Drawing.Size(474, 44)
        Me.mnuPutToBack.Text = "Put To Back"
        Me.mnuPutToBack.ToolTipText = "Put selection to the back of the visual layers"
        '
        'mnuBringToFront
        '
        Me.mnuBringToFront.Image = My.Resources.Res_MainMenu.Arrange_MoveToTop_20x20
        Me.mnuBringToFront.Name = "mnuBringToFront"
        Me.mnuBringToFront.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.mnuBringToFront.Size = New System.Drawing.Size(474, 44)
        Me.mnuBringToFront.Text = "Bring To Front"
        Me.mnuBringToFront.ToolTipText = "Bring selection to the front of the visual layers"
        '
        'mnuMoveBackwards
        '
        Me.mnuMoveBackwards.Image = My.Resources.Res_MainMenu.Arrange_MoveDown_20x20
        Me.mnuMoveBackwards.Name = "mnuMoveBackwards"
        Me.mnuMoveBackwards.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.B), System.Windows.Forms.Keys)
        Me.mnuMoveBackwards.Size = New System.Drawing.Size(474, 44)
        Me.mnuMoveBackwards.Text = "Move Backwards"
        Me.mnuMoveBackwards.ToolTipText = "Move selection down one visual layer"
        '
        'mnuMoveForwards
        '
        Me.mnuMoveForwards.Image = My.Resources.Res_MainMenu.Arrange_MoveUp_20x20
        Me.mnuMoveForwards.Name = "mnuMoveForwards"
        Me.mnuMoveForwards.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.F), System.Windows.Forms.Keys)
        Me.mnuMoveForwards.Size = New System.Drawing.Size(474, 44)
        Me.mnuMoveForwards.Text = "Move Forwards"
        Me.mnuMoveForwards.ToolTipText = "Move selection up one visual layer"
        '
        'ToolStripSeparator19
        '
        Me.ToolStripSeparator19.Name = "ToolStripSeparator19"
        Me.ToolStripSeparator19.Size = New System.Drawing.Size(471, 6)
        '
        'mnuAlignSelection
        '
        Me.mnuAlignSelection.Enabled = False
        Me.mnuAlignSelection.Name = "mnuAlignSelection"
        Me.mnuAlignSelection.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.W), System.Windows.Forms.Keys)
        Me.mnuAlignSelection.Size = New System.Drawing.Size(474, 44)
        Me.mnuAlignSelection.Text = "Align Selection"
        '
        'ToolStripSeparator5
        '
        Me.ToolStripSeparator5.Name = "ToolStripSeparator5"
        Me.ToolStripSeparator5.Size = New System.Drawing.Size(454, 6)
        '
        'mnuGroupSelection
        '
        Me.mnuGroupSelection.Image = My.Resources.Res_MainMenu.Group_20x20
        Me.mnuGroupSelection.Name = "mnuGroupSelection"
        Me.mnuGroupSelection.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.G), System.Windows.Forms.Keys)
        Me.mnuGroupSelection.Size = New System.Drawing.Size(457, 44)
        Me.mnuGroupSelection.Text = "Group"
        Me.mnuGroupSelection.ToolTipText = "Create a group from the current selection."
        '
        'mnuUngroupSelection
        '
        Me.mnuUngroupSelection.Image = My.Resources.Res_MainMenu.Ungroup_20x20
        Me.mnuUngroupSelection.Name = "mnuUngroupSelection"
        Me.mnuUngroupSelection.ShortcutKeys = CType(((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Shift) _
            Or System.Windows.Forms.Keys.G), System.Windows.Forms.Keys)
        Me.mnuUngroupSelection.Size = New System.Drawing.Size(457, 44)
        Me.mnuUngroupSelection.Text = "Ungroup"
        Me.mnuUngroupSelection.ToolTipText = "Remove all selected objects from all groups"
        '
        'mnuClusterSelection
        '
        Me.mnuClusterSelection.Image = My.Resources.Res_MainMenu.Cluster_20x20
        Me.mnuClusterSelection.Name = "mnuClusterSelection"
        Me.mnuClusterSelection.Size = New System.Drawing.Size(457, 44)
        Me.mnuClusterSelection.Text = "Cluster"
        Me.mnuClusterSelection.ToolTipText = "Create a cluster from the current selection."
        '
        'ToolStripSeparator30
        '
        Me.ToolStripSeparator30.Name = "ToolStripSeparator30"
        Me.ToolStripSeparator30.Size = New System.Drawing.Size(454, 6)
        '
        'mnuFind
        '
        Me.mnuFind.Image = My.Resources.Res_MainMenu.Find_20x20
        Me.mnuFind.Name = "mnuFind"
        Me.mnuFind.ShortcutKeys = System.Windows.Forms.Keys.F3
        Me.mnuFind.Size = New System.Drawing.Size(457, 44)
        Me.mnuFind.Text = "Find…"
        '
        'mnuCreate
        '
        Me.mnuCreate.Name = "mnuCreate"
        Me.mnuCreate.ShortcutKeys = System.Windows.Forms.Keys.F4
        Me.mnuCreate.Size = New System.Drawing.Size(457, 44)
        Me.mnuCreate.Text = "Create…"
        Me.mnuCreate.ToolTipText = "Display the Create Component pop-up"
        '
        'mnuView
        '
        Me.mnuView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuResetCanvas, Me.mnuRemoteControlPanel, Me.mnuRibbonTabIcons, Me.mnuShowCanvasToolbar, Me.mnuCategoryPanels, Me.mnuDrawSeparators, Me.mnuDrawAllComponents, Me.mnuDataViewer, Me.mnuShowTooltip, Me.mnuObjectBrowser, Me.ToolStripSeparator12, Me.mnuStoreCurrentView, Me.mnuRestoreView, Me.mnuZoom, Me.ToolStripSeparator18, Me.mnuCanvasFps, Me.mnuDocumentInfo})
        Me.mnuView.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuView.Name = "mnuView"
        Me.mnuView.Size = New System.Drawing.Size(86, 38)
        Me.mnuView.Text = "View"
        '
        'mnuResetCanvas
        '
        Me.mnuResetCanvas.Image = My.Resources.Res_MainMenu.ResetCanvas_20x20
        Me.mnuResetCanvas.Name = "mnuResetCanvas"
        Me.mnuResetCanvas.Size = New System.Drawing.Size(381, 44)
        Me.mnuResetCanvas.Text = "Reset Canvas…"
        Me.mnuResetCanvas.ToolTipText = "Reset errors and re-enable the canvas"
        '
        'mnuRemoteControlPanel
        '
        Me.mnuRemoteControlPanel.Image = My.Resources.Res_MainMenu.RCP_20x20
        Me.mnuRemoteControlPanel.Name = "mnuRemoteControlPanel"
        Me.mnuRemoteControlPanel.Size = New System.Drawing.Size(381, 44)
        Me.mnuRemoteControlPanel.Text = "Remote Control Panel"
        '
        'mnuShowCanvasToolbar
        '
        Me.mnuShowCanvasToolbar.Image = My.Resources.Res_MainMenu.CanvasToolbar_20x20
        Me.mnuShowCanvasToolbar.Name = "mnuShowCanvasToolbar"
        Me.mnuShowCanvasToolbar.Size = New System.Drawing.Size(381, 44)
        Me.mnuShowCanvasToolbar.Text = "Canvas Toolbar"
        Me.mnuShowCanvasToolbar.ToolTipText = "Show or hide the canvas toolbar"
        '
        'mnuCategoryPanels
        '
        Me.mnuCategoryPanels.Image = My.Resources.Res_MainMenu.ComponentTabs_20x20
        Me.mnuCategoryPanels.Name = "mnuCategoryPanels"
        Me.mnuCategoryPanels.Size = New System.Drawing.Size(381, 44)
        Me.mnuCategoryPanels.Text = "Component Tabs"
        Me.mnuCategoryPanels.ToolTipText = "Show or hide the Component tabs"
        '
        'mnuDrawSeparators
        '
        Me.mnuDrawSeparators.Image = My.Resources.Res_MainMenu.ExposureSeparators_20x20
        Me.mnuDrawSeparators.Name = "mnuDrawSeparators"
        Me.mnuDrawSeparators.Size = New System.Drawing.Size(381, 44)
        Me.mnuDrawSeparators.Text = "Panel Separators"
        Me.mnuDrawSeparators.ToolTipText = "Show or hide separators between icon groups on the panels"
        '
        'mnuDrawAllComponents
        '
        Me.mnuDrawAllComponents.Image = My.Resources.Res_MainMenu.ShowObscure_20x20
        Me.mnuDrawAllComponents.Name = "mnuDrawAllComponents"
        Me.mnuDrawAllComponents.Size = New System.Drawing.Size(381, 44)
        Me.mnuDrawAllComponents.Text = "Obscure Components"
        Me.mnuDrawAllComponents.ToolTipText = "Show or hide obscure components on the panels (normally they are only shown on dr" &
    "opdowns)"
        '
        'mnuDataViewer
        '
        Me.mnuDataViewer.Image = My.Resources.Res_MainMenu.DataViewer_20x20
        Me.mnuDataViewer.Name = "mnuDataViewer"
        Me.mnuDataViewer.Size = New System.Drawing.Size(381, 44)
        Me.mnuDataViewer.Text = "Data Viewer…"
        Me.mnuDataViewer.ToolTipText = "Show a new Data Viewer window"
        '
        'mnuShowTooltip
        '
        Me.mnuShowTooltip.Name = "mnuShowTooltip"
        Me.mnuShowTooltip.Size = New System.Drawing.Size(381, 44)
        Me.mnuShowTooltip.Text = "Show Tooltip"
        Me.mnuShowTooltip.ToolTipText = "Show the Grasshopper tooltip."
        '
        'mnuObjectBrowser
        '
        Me.mnuObjectBrowser.Name = "mnuObjectBrowser"
        Me.mnuObjectBrowser.Size = New System.Drawing.Size(381, 44)
        Me.mnuObjectBrowser.Text = "Object Browser…"
        '
        'ToolStripSeparator12
        '
        Me.ToolStripSeparator12.Name = "ToolStripSeparator12"
        Me.ToolStripSeparator12.Size = New System.Drawing.Size(378, 6)
        '
        'mnuStoreCurrentView
        '
        Me.mnuStoreCurrentView.Image = My.Resources.Res_MainMenu.NamedView_20x20
        Me.mnuStoreCurrentView.Name = "mnuStoreCurrentView"
        Me.mnuStoreCurrentView.Size = New System.Drawing.Size(381, 44)
        Me.mnuStoreCurrentView.Text = "Store Current View…"
        Me.mnuStoreCurrentView.ToolTipText = "Save the current canvas view"
        '
        'mnuRestoreView
        '
        Me.mnuRestoreView.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NoNamedViewsToolStripMenuItem})
        Me.mnuRestoreView.Image = My.Resources.Res_MainMenu.NamedView_20x20
        Me.mnuRestoreView.Name = "mnuRestoreView"
        Me.mnuRestoreView.Size = New System.Drawing.Size(381, 44)
        Me.mnuRestoreView.Text = "Restore Named View"
        '
        'NoNamedViewsToolStripMenuItem
        '
        Me.NoNamedViewsToolStripMenuItem.Enabled = False
        Me.NoNamedViewsToolStripMenuItem.Name = "NoNamedViewsToolStripMenuItem"
        Me.NoNamedViewsToolStripMenuItem.Size = New System.Drawing.Size(352, 44)
        Me.NoNamedViewsToolStripMenuItem.Text = "No Named Views…"
        '
        'mnuZoom
        '
        Me.mnuZoom.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuZoomSelected, Me.mnuZoomExtents, Me.mnuFocusUpperLeft, Me.mnuFocusUpperRight, Me.mnuFocusLowerLeft, Me.mnuFocusLowerRight, Me.mnuRhinoZoomSelected})
        Me.mnuZoom.Name = "mnuZoom"
        Me.mnuZoom.Size = New System.Drawing.Size(381, 44)
        Me.mnuZoom.Text = "Zoom"
        '
        'mnuZoomSelected
        '
        Me.mnuZoomSelected.Image = My.Resources.Res_MainMenu.ZoomSelected_16x16
        Me.mnuZoomSelected.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuZoomSelected.Name = "mnuZoomSelected"
        Me.mnuZoomSelected.Size = New System.Drawing.Size(348, 44)
        Me.mnuZoomSelected.Text = "Zoom Selected"
        '
        'mnuZoomExtents
        '
        Me.mnuZoomExtents.Image = My.Resources.Res_MainMenu.ZoomDocument_16x16
        Me.mnuZoomExtents.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuZoomExtents.Name = "mnuZoomExtents"
        Me.mnuZoomExtents.Size = New System.Drawing.Size(348, 44)
        Me.mnuZoomExtents.Text = "Zoom Extents"
        '
        'mnuFocusUpperLeft
        '
        Me.mnuFocusUpperLeft.Image = My.Resources.Res_MainMenu.Focus_UpperLeft_16x16
        Me.mnuFocusUpperLeft.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuFocusUpperLeft.Name = "mnuFocusUpperLeft"
        Me.mnuFocusUpperLeft.Size = New System.Drawing.Size(348, 44)
        Me.mnuFocusUpperLeft.Text = "Focus Upper-Left"
        '
        'mnuFocusUpperRight
        '
        Me.mnuFocusUpperRight.Image = My.Resources.Res_MainMenu.Focus_UpperRight_16x16
        Me.mnuFocusUpperRight.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuFocusUpperRight.Name = "mnuFocusUpperRight"
        Me.mnuFocusUpperRight.Size = New System.Drawing.Size(348, 44)
        Me.mnuFocusUpperRight.Text = "Focus Upper-Right"
        '
        'mnuFocusLowerLeft
        '
        Me.mnuFocusLowerLeft.Image = My.Resources.Res_MainMenu.Focus_LowerLeft_16x16
        Me.mnuFocusLowerLeft.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuFocusLowerLeft.Name = "mnuFocusLowerLeft"
        Me.mnuFocusLowerLeft.Size = New System.Drawing.Size(348, 44)
        Me.mnuFocusLowerLeft.Text = "Focus Lower-Left"
        '
        'mnuFocusLowerRight
        '
        Me.mnuFocusLowerRight.Image = My.Resources.Res_MainMenu.Focus_LowerRight_16x16
        Me.mnuFocusLowerRight.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuFocusLowerRight.Name = "mnuFocusLowerRight"
        Me.mnuFocusLowerRight.Size = New System.Drawing.Size(348, 44)
        Me.mnuFocusLowerRight.Text = "Focus Lower-Right"
        '
        'mnuRhinoZoomSelected
        '
        Me.mnuRhinoZoomSelected.Image = My.Resources.Res_MainMenu.ZoomOnPreview_20x20
        Me.mnuRhinoZoomSelected.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuRhinoZoomSelected.Name = "mnuRhinoZoomSelected"
        Me.mnuRhinoZoomSelected.Size = New System.Drawing.Size(348, 44)
        Me.mnuRhinoZoomSelected.Text = "Zoom on Preview"
        Me.mnuRhinoZoomSelected.ToolTipText = "Focus on the selected preview geometry"
        '
        'ToolStripSeparator18
        '
        Me.ToolStripSeparator18.Name = "ToolStripSeparator18"
        Me.ToolStripSeparator18.Size = New System.Drawing.Size(378, 6)
        '
        'mnuCanvasFps
        '
        Me.mnuCanvasFps.Image = My.Resources.Res_MainMenu.CanvasRedraw_20x20
        Me.mnuCanvasFps.Name = "mnuCanvasFps"
        Me.mnuCanvasFps.Size = New System.Drawing.Size(381, 44)
        Me.mnuCanvasFps.Text = "Canvas redraw speed"
        Me.mnuCanvasFps.ToolTipText = "Test the frames/second performance of the Canvas"
        '
        'mnuDocumentInfo
        '
        Me.mnuDocumentInfo.Name = "mnuDocumentInfo"
        Me.mnuDocumentInfo.Size = New System.Drawing.Size(381, 44)
        Me.mnuDocumentInfo.Text = "Document Info…"
        Me.mnuDocumentInfo.ToolTipText = "Display some debug information about the current document"
        '
        'mnuDisplay
        '
        Me.mnuDisplay.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDrawIcons, Me.mnuDrawFancyWires, Me.mnuFullNames, Me.ToolStripSeparator6, Me.mnuPreviewMeshSettings, Me.mnuNoPreview, Me.mnuWireframePreview, Me.mnuShadedPreview, Me.mnuPreviewBoundary, Me.mnuSelectedOnlyPreview, Me.mnuPreviewSettings, Me.ToolStripSeparator14, Me.mnuPreviewPointFlavour, Me.mnuPlaneRadius, Me.mnuDrawMeshEdges, Me.mnuGumballs, Me.mnuOpenGLSprites, Me.ToolStripSeparator2, Me.mnuWidgets})
        Me.mnuDisplay.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuDisplay.Name = "mnuDisplay"
        Me.mnuDisplay.Size = New System.Drawing.Size(112, 38)
        Me.mnuDisplay.Text = "Display"
        '
        'mnuDrawIcons
        '
        Me.mnuDrawIcons.Image = My.Resources.Res_MainMenu.Component_Icons_20x20
        Me.mnuDrawIcons.Name = "mnuDrawIcons"
        Me.mnuDrawIcons.Size = New System.Drawing.Size(457, 44)
        Me.mnuDrawIcons.Text = "Draw Icons"
        Me.mnuDrawIcons.ToolTipText = "Draw component icons instead of names"
        '
        'mnuDrawFancyWires
        '
        Me.mnuDrawFancyWires.Image = My.Resources.Res_MainMenu.Fancy_Wires_20x20
        Me.mnuDrawFancyWires.Name = "mnuDrawFancyWires"
        Me.mnuDrawFancyWires.Size = New System.Drawing.Size(457, 44)
        Me.mnuDrawFancyWires.Text = "Draw Fancy Wires"
        Me.mnuDrawFancyWires.ToolTipText = "Draw wires using a different line-style for every type of data flow" & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10)
        '
        'mnuFullNames
        '
        Me.mnuFullNames.Image = My.Resources.Res_MainMenu.ShowFullName_20x20
        Me.mnuFullNames.Name = "mnuFullNames"
        Me.mnuFullNames.Size = New System.Drawing.Size(457, 44)
        Me.mnuFullNames.Text = "Draw Full Names"
        Me.mnuFullNames.ToolTipText = "Draw full names instead of abbreviations"
        '
        'ToolStripSeparator6
        '
        Me.ToolStripSeparator6.Name = "ToolStripSeparator6"
        Me.ToolStripSeparator6.Size = New System.Drawing.Size(454, 6)
        '
        'mnuPreviewMeshSettings
        '
        Me.mnuPreviewMeshSettings.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuDisablePreviewMeshing, Me.mnuLowQualityMeshing, Me.mnuHighQualityMeshing, Me.mnuDocumentMeshQuality, Me.mnuCustomMeshQuality, Me.ToolStripSeparator22, Me.mnuEditCustomMeshQuality})
        Me.mnuPreviewMeshSettings.Name = "mnuPreviewMeshSettings"
        Me.mnuPreviewMeshSettings.Size = New System.Drawing.Size(457, 44)
        Me.mnuPreviewMeshSettings.Text = "Preview Mesh Settings"
        '
        'mnuDisablePreviewMeshing
        '
        Me.mnuDisablePreviewMeshing.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshNone_24x24
        Me.mnuDisablePreviewMeshing.Name = "mnuDisablePreviewMeshing"
        Me.mnuDisablePreviewMeshing.Size = New System.Drawing.Size(361, 44)
        Me.mnuDisablePreviewMeshing.Text = "Disable Meshing"
        Me.mnuDisablePreviewMeshing.ToolTipText = "Do not compute preview meshes"
        '
        'mnuLowQualityMeshing
        '
        Me.mnuLowQualityMeshing.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshCoarse_24x24
        Me.mnuLowQualityMeshing.Name = "mnuLowQualityMeshing"
        Me.mnuLowQualityMeshing.Size = New System.Drawing.Size(361, 44)
        Me.mnuLowQualityMeshing.Text = "Low Quality"
        Me.mnuLowQualityMeshing.ToolTipText = "Fast and coarse preview meshing"
        '
        'mnuHighQualityMeshing
        '
        Me.mnuHighQualityMeshing.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshSmooth_24x24
        Me.mnuHighQualityMeshing.Name = "mnuHighQualityMeshing"
        Me.mnuHighQualityMeshing.Size = New System.Drawing.Size(361, 44)
        Me.mnuHighQualityMeshing.Text = "High Quality"
        Me.mnuHighQualityMeshing.ToolTipText = "Slow and smooth preview meshing"
        '
        'mnuDocumentMeshQuality
        '
        Me.mnuDocumentMeshQuality.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshDocument_24x24
        Me.mnuDocumentMeshQuality.Name = "mnuDocumentMeshQuality"
        Me.mnuDocumentMeshQuality.Size = New System.Drawing.Size(361, 44)
        Me.mnuDocumentMeshQuality.Text = "Document Quality"
        Me.mnuDocumentMeshQuality.ToolTipText = "Use the Rhino document meshing settings"
        '
        'mnuCustomMeshQuality
        '
        Me.mnuCustomMeshQuality.Image = My.Resources.Res_CanvasToolbar.Preview_PreviewMeshCustom_24x24
        Me.mnuCustomMeshQuality.Name = "mnuCustomMeshQuality"
        Me.mnuCustomMeshQuality.Size = New System.Drawing.Size(361, 44)
        Me.mnuCustomMeshQuality.Text = "Custom Quality"
        Me.mnuCustomMeshQuality.ToolTipText = "Use custom mesh quality"
        '
        'ToolStripSeparator22
        '
        Me.ToolStripSeparator22.Name = "ToolStripSeparator22"
        Me.ToolStripSeparator22.Size = New System.Drawing.Size(358, 6)
        '
        'mnuEditCustomMeshQuality
        '
        Me.mnuEditCustomMeshQuality.Name = "mnuEditCustomMeshQuality"
        Me.mnuEditCustomMeshQuality.Size = New System.Drawing.Size(361, 44)
        Me.mnuEditCustomMeshQuality.Text = "Edit Custom Quality"
        Me.mnuEditCustomMeshQuality.ToolTipText = "Modify the custom mesh quality"
        '
        'mnuNoPreview
        '
        Me.mnuNoPreview.Image = My.Resources.Res_MainMenu.NoPreview_20x20
        Me.mnuNoPreview.Name = "mnuNoPreview"
        Me.mnuNoPreview.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.D1), System.Windows.Forms.Keys)
        Me.mnuNoPreview.Size = New System.Drawing.Size(457, 44)
        Me.mnuNoPreview.Text = "No Preview"
        Me.mnuNoPreview.ToolTipText = "Don't draw any preview geometry"
        '
        'mnuWireframePreview
        '
        Me.mnuWireframePreview.Image = My.Resources.Res_MainMenu.WireframePreview_20x20
        Me.mnuWireframePreview.Name = "mnuWireframePreview"
        Me.mnuWireframePreview.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.D2), System.Windows.Forms.Keys)
        Me.mnuWireframePreview.Size = New System.Drawing.Size(457, 44)
        Me.mnuWireframePreview.Text = "Wireframe Preview"
        Me.mnuWireframePreview.ToolTipText = "Draw wireframe preview geometry"
        '
        'mnuShadedPreview
        '
        Me.mnuShadedPreview.Image = My.Resources.Res_MainMenu.ShadedPreview_20x20
        Me.mnuShadedPreview.Name = "mnuShadedPreview"
        Me.mnuShadedPreview.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.D3), System.Windows.Forms.Keys)
        Me.mnuShadedPreview.Size = New System.Drawing.Size(457, 44)
        Me.mnuShadedPreview.Text = "Shaded Preview"
        Me.mnuShadedPreview.ToolTipText = "Draw shaded preview geometry"
        '
        'mnuSelectedOnlyPreview
        '
        Me.mnuSelectedOnlyPreview.Image = My.Resources.Res_MainMenu.SelectedOnlyPreview_20x20
        Me.mnuSelectedOnlyPreview.Name = "mnuSelectedOnlyPreview"
        Me.mnuSelectedOnlyPreview.Size = New System.Drawing.Size(457, 44)
        Me.mnuSelectedOnlyPreview.Text = "Selected Only Preview"
        Me.mnuSelectedOnlyPreview.ToolTipText = "Only draw preview geometry for selected objects"
        '
        'mnuPreviewSettings
        '
        Me.mnuPreviewSettings.Image = My.Resources.Res_MainMenu.PreviewSettings_20x20
        Me.mnuPreviewSettings.Name = "mnuPreviewSettings"
        Me.mnuPreviewSettings.Size = New System.Drawing.Size(457, 44)
        Me.mnuPreviewSettings.Text = "Preview Settings…"
        Me.mnuPreviewSettings.ToolTipText = "Show the preview settings for the current document"
        '
        'ToolStripSeparator14
        '
        Me.ToolStripSeparator14.Name = "ToolStripSeparator14"
        Me.ToolStripSeparator14.Size = New System.Drawing.Size(454, 6)
        '
        'mnuPreviewPointFlavour
        '
        Me.mnuPreviewPointFlavour.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuPointStyleSimple, Me.mnuPointStyleCircle, Me.mnuPointStyleX})
        Me.mnuPreviewPointFlavour.Name = "mnuPreviewPointFlavour"
        Me.mnuPreviewPointFlavour.Size = New System.Drawing.Size(457, 44)
        Me.mnuPreviewPointFlavour.Text = "Preview Point Flavour"
        Me.mnuPreviewPointFlavour.ToolTipText = "Set the style of preview points"
        '
        'mnuPointStyleSimple
        '
        Me.mnuPointStyleSimple.Image = My.Resources.Res_MainMenu.PointStyleSimplePoint_20x20
        Me.mnuPointStyleSimple.Name = "mnuPointStyleSimple"
        Me.mnuPointStyleSimple.Size = New System.Drawing.Size(206, 44)
        Me.mnuPointStyleSimple.Text = "Dot"
        Me.mnuPointStyleSimple.ToolTipText = "A small dot of a single colour"
        '
        'mnuPointStyleCircle
        '
        Me.mnuPointStyleCircle.Image = My.Resources.Res_MainMenu.PointStyleControlPoint_20x20
        Me.mnuPointStyleCircle.Name = "mnuPointStyleCircle"
        Me.mnuPointStyleCircle.Size = New System.Drawing.Size(206, 44)
        Me.mnuPointStyleCircle.Text = "Point"
        Me.mnuPointStyleCircle.ToolTipText = "A slightly larger dot with a white center"
        '
        'mnuPointStyleX
        '
        Me.mnuPointStyleX.Image = My.Resources.Res_MainMenu.PointStyleX_20x20
        Me.mnuPointStyleX.Name = "mnuPointStyleX"
        Me.mnuPointStyleX.Size = New System.Drawing.Size(206, 44)
        Me.mnuPointStyleX.Text = "Cross"
        Me.mnuPointStyleX.ToolTipText = "An x-shaped cross"
        '
        'mnuPlaneRadius
        '
        Me.mnuPlaneRadius.Image = My.Resources.Res_MainMenu.PlanePreviewRadius_20x20
        Me.mnuPlaneRadius.Name = "mnuPlaneRadius"
        Me.mnuPlaneRadius.Size = New System.Drawing.Size(457, 44)
        Me.mnuPlaneRadius.Text = "Preview Plane Size"
        Me.mnuPlaneRadius.ToolTipText = "Set the size (in model units) of preview planes"
        '
        'mnuDrawMeshEdges
        '
        Me.mnuDrawMeshEdges.Image = My.Resources.Res_MainMenu.MeshWireDisplay_20x20
        Me.mnuDrawMeshEdges.Name = "mnuDrawMeshEdges"
        Me.mnuDrawMeshEdges.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.M), System.Windows.Forms.Keys)
        Me.mnuDrawMeshEdges.Size = New System.Drawing.Size(457, 44)
        Me.mnuDrawMeshEdges.Text = "Preview Mesh Edges"
        Me.mnuDrawMeshEdges.ToolTipText = "Show or hide mesh edges in the preview"
        '
        'mnuGumballs
        '
        Me.mnuGumballs.Image = My.Resources.Res_MainMenu.Display_Gumballs_20x20
        Me.mnuGumballs.Name = "mnuGumballs"
        Me.mnuGumballs.Size = New System.Drawing.Size(457, 44)
        Me.mnuGumballs.Text = "Gumballs"
        '
        'mnuOpenGLSprites
        '
        Me.mnuOpenGLSprites.Enabled = False
        Me.mnuOpenGLSprites.Image = My.Resources.Res_MainMenu.OpenGL_Sprites_20x20
        Me.mnuOpenGLSprites.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuOpenGLSprites.Name = "mnuOpenGLSprites"
        Me.mnuOpenGLSprites.Size = New System.Drawing.Size(457, 44)
        Me.mnuOpenGLSprites.Text = "Use OpenGL Sprites"
        Me.mnuOpenGLSprites.Visible = False
        '
        'ToolStripSeparator2
        '
        Me.ToolStripSeparator2.Name = "ToolStripSeparator2"
        Me.ToolStripSeparator2.Size = New System.Drawing.Size(454, 6)
        '
        'mnuWidgets
        '
        Me.mnuWidgets.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBlankWidgetItem})
        Me.mnuWidgets.Image = My.Resources.Res_MainMenu.Widgets_20x20
        Me.mnuWidgets.Name = "mnuWidgets"
        Me.mnuWidgets.Size = New System.Drawing.Size(457, 44)
        Me.mnuWidgets.Text = "Canvas Widgets"
        '
        'mnuBlankWidgetItem
        '
        Me.mnuBlankWidgetItem.Enabled = False
        Me.mnuBlankWidgetItem.Name = "mnuBlankWidgetItem"
        Me.mnuBlankWidgetItem.Size = New System.Drawing.Size(368, 44)
        Me.mnuBlankWidgetItem.Text = "No widgets loaded…"
        '
        'mnuSolution
        '
        Me.mnuSolution.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuRecompute, Me.mnuClear, Me.mnuDisableSolver, Me.mnuClearIgnoreList, Me.mnuUpgradeComponents, Me.mnuBakeSelected, Me.ToolStripSeparator16, Me.mnuSaveState, Me.mnuRestoreState, Me.mnuDeleteState, Me.ToolStripSeparator15, Me.mnuPreviewOn, Me.mnuPreviewOff, Me.mnuTogglePreview, Me.ToolStripSeparator24, Me.mnuEnableSelection, Me.mnuDisableSelection, Me.mnuToggleEnableSelection})
        Me.mnuSolution.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuSolution.Name = "mnuSolution"
        Me.mnuSolution.Size = New System.Drawing.Size(124, 38)
        Me.mnuSolution.Text = "Solution"
        '
        'mnuRecompute
        '
        Me.mnuRecompute.Image = My.Resources.Res_MainMenu.RunSolution_20x20
        Me.mnuRecompute.Name = "mnuRecompute"
        Me.mnuRecompute.ShortcutKeys = System.Windows.Forms.Keys.F5
        Me.mnuRecompute.Size = New System.Drawing.Size(477, 44)
        Me.mnuRecompute.Text = "Recompute"
        Me.mnuRecompute.ToolTipText = "Force a complete recompute of all objects"
        '
        'mnuClear
        '
        Me.mnuClear.Name = "mnuClear"
        Me.mnuClear.ShortcutKeys = System.Windows.Forms.Keys.F6
        Me.mnuClear.Size = New System.Drawing.Size(477, 44)
        Me.mnuClear.Text = "Clear"
        Me.mnuClear.ToolTipText = "Clear all data from all objects"
        '
        'mnuDisableSolver
        '
        Me.mnuDisableSolver.Name = "mnuDisableSolver"
        Me.mnuDisableSolver.Size = New System.Drawing.Size(477, 44)
        Me.mnuDisableSolver.Text = "Disable Solver"
        Me.mnuDisableSolver.ToolTipText = "Disable/Enable the Grasshopper solver"
        '
        'mnuClearIgnoreList
        '
        Me.mnuClearIgnoreList.Name = "mnuClearIgnoreList"
        Me.mnuClearIgnoreList.Size = New System.Drawing.Size(477, 44)
        Me.mnuClearIgnoreList.Text = "Clear Exceptions"
        Me.mnuClearIgnoreList.ToolTipText = "Re-enable all disabled exceptions"
        '
        'mnuUpgradeComponents
        '
        Me.mnuUpgradeComponents.Name = "mnuUpgradeComponents"
        Me.mnuUpgradeComponents.Size = New System.Drawing.Size(477, 44)
        Me.mnuUpgradeComponents.Text = "Upgrade Components..."
        Me.mnuUpgradeComponents.ToolTipText = "Replace legacy components with their most recent reincarnations"
        '
        'mnuBakeSelected
        '
        Me.mnuBakeSelected.Image = My.Resources.Res_MainMenu.Bake_20x20
        Me.mnuBakeSelected.Name = "mnuBakeSelected"
        Me.mnuBakeSelected.ShortcutKeyDisplayString = "Insert"
        Me.mnuBakeSelected.ShortcutKeys = System.Windows.Forms.Keys.Insert
        Me.mnuBakeSelected.Size = New System.Drawing.Size(477, 44)
        Me.mnuBakeSelected.Text = "Bake Selected"
        Me.mnuBakeSelected.ToolTipText = "Bake geometry inside all selected objects"
        '
        'ToolStripSeparator16
        '
        Me.ToolStripSeparator16.Name = "ToolStripSeparator16"
        Me.ToolStripSeparator16.Size = New System.Drawing.Size(474, 6)
        '
        'mnuSaveState
        '
        Me.mnuSaveState.Image = My.Resources.Res_MainMenu.SolutionState_20x20
        Me.mnuSaveState.Name = "mnuSaveState"
        Me.mnuSaveState.Size = New System.Drawing.Size(477, 44)
        Me.mnuSaveState.Text = "Save State…"
        Me.mnuSaveState.ToolTipText = "Save the current state of specific objects"
        '
        'mnuRestoreState
        '
        Me.mnuRestoreState.Name = "mnuRestoreState"
        Me.mnuRestoreState.Size = New System.Drawing.Size(477, 44)
        Me.mnuRestoreState.Text = "Restore State"
        '
        'mnuDeleteState
        '
        Me.mnuDeleteState.Name = "mnuDeleteState"
        Me.mnuDeleteState.Size = New System.Drawing.Size(477, 44)
        Me.mnuDeleteState.Text = "Delete State"
        '
        'ToolStripSeparator15
        '
        Me.ToolStripSeparator15.Name = "ToolStripSeparator15"
        Me.ToolStripSeparator15.Size = New System.Drawing.Size(474, 6)
        '
        'mnuPreviewOn
        '
        Me.mnuPreviewOn.Image = My.Resources.Res_MainMenu.Object_Preview_On_20x20
        Me.mnuPreviewOn.Name = "mnuPreviewOn"
        Me.mnuPreviewOn.Size = New System.Drawing.Size(477, 44)
        Me.mnuPreviewOn.Text = "Preview Selected On"
        Me.mnuPreviewOn.ToolTipText = "Enable preview geometry for all selected objects"
        '
        'mnuPreviewOff
        '
        Me.mnuPreviewOff.Image = My.Resources.Res_MainMenu.Object_Preview_Off_20x20
        Me.mnuPreviewOff.Name = "mnuPreviewOff"
        Me.mnuPreviewOff.Size = New System.Drawing.Size(477, 44)
        Me.mnuPreviewOff.Text = "Preview Selected Off"
        Me.mnuPreviewOff.ToolTipText = "Disable preview geometry for all selected objects"
        '
        'mnuTogglePreview
        '
        Me.mnuTogglePreview.Image = My.Resources.Res_MainMenu.Object_Preview_Toggle_20x20
        Me.mnuTogglePreview.Name = "mnuTogglePreview"
        Me.mnuTogglePreview.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.Q), System.Windows.Forms.Keys)
        Me.mnuTogglePreview.Size = New System.Drawing.Size(477, 44)
        Me.mnuTogglePreview.Text = "Toggle Preview"
        Me.mnuTogglePreview.ToolTipText = "Toggle preview geometry visibility for all selected objects"
        '
        'ToolStripSeparator24
        '
        Me.ToolStripSeparator24.Name = "ToolStripSeparator24"
        Me.ToolStripSeparator24.Size = New System.Drawing.Size(474, 6)
        '
        'mnuEnableSelection
        '
        Me.mnuEnableSelection.Image = My.Resources.Res_MainMenu.Object_Enabled_On_20x20
        Me.mnuEnableSelection.Name = "mnuEnableSelection"
        Me.mnuEnableSelection.Size = New System.Drawing.Size(477, 44)
        Me.mnuEnableSelection.Text = "Enable Selected"
        Me.mnuEnableSelection.ToolTipText = "Enable all selected objects"
        '
        'mnuDisableSelection
        '
        Me.mnuDisableSelection.Image = My.Resources.Res_MainMenu.Object_Enabled_Off_20x20
        Me.mnuDisableSelection.Name = "mnuDisableSelection"
        Me.mnuDisableSelection.Size = New System.Drawing.Size(477, 44)
        Me.mnuDisableSelection.Text = "Disable Selected"
        Me.mnuDisableSelection.ToolTipText = "Disable all selected objects"
        '
        'mnuToggleEnableSelection
        '
        Me.mnuToggleEnableSelection.Image = My.Resources.Res_MainMenu.Object_Enabled_Toggle_20x20
        Me.mnuToggleEnableSelection.Name = "mnuToggleEnableSelection"
        Me.mnuToggleEnableSelection.ShortcutKeys = CType((System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.E), System.Windows.Forms.Keys)
        Me.mnuToggleEnableSelection.Size = New System.Drawing.Size(477, 44)
        Me.mnuToggleEnableSelection.Text = "Toggle Enable Selected"
        Me.mnuToggleEnableSelection.ToolTipText = "Disable all selected objects"
        '
        'mnuHelp
        '
        Me.mnuHelp.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuTutorialFiles, Me.mnuGrasshopperGroup, Me.mnuLearnGrasshopper, Me.mnuComponentReference, Me.ToolStripSeparator9, Me.mnuExportHelp, Me.mnuDownloadSDKDocs, Me.ToolStripSeparator28, Me.mnuVersionHistory, Me.mnuAbout})
        Me.mnuHelp.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuHelp.Name = "mnuHelp"
        Me.mnuHelp.Size = New System.Drawing.Size(85, 38)
        Me.mnuHelp.Text = "Help"
        '
        'mnuTutorialFiles
        '
        Me.mnuTutorialFiles.Name = "mnuTutorialFiles"
        Me.mnuTutorialFiles.Size = New System.Drawing.Size(383, 44)
        Me.mnuTutorialFiles.Text = "Tutorial Files"
        '
        'mnuGrasshopperGroup
        '
        Me.mnuGrasshopperGroup.Image = My.Resources.Res_MainMenu.Weblink_20x20
        Me.mnuGrasshopperGroup.Name = "mnuGrasshopperGroup"
        Me.mnuGrasshopperGroup.Size = New System.Drawing.Size(383, 44)
        Me.mnuGrasshopperGroup.Text = "Grasshopper Support"
        Me.mnuGrasshopperGroup.ToolTipText = "Get help on forum.example"
        '
        'mnuLearnGrasshopper
        '
        Me.mnuLearnGrasshopper.Name = "mnuGrasshopperGroup"
        Me.mnuLearnGrasshopper.Size = New System.Drawing.Size(383, 44)
        Me.mnuLearnGrasshopper.Text = "Learn Grasshopper"
        Me.mnuLearnGrasshopper.ToolTipText = "Browse tutorials and instructional material."
        '
        'mnuComponentReference
        '
        Me.mnuComponentReference.Name = "mnuComponentReference"
        Me.mnuComponentReference.Size = New System.Drawing.Size(383, 44)
        Me.mnuComponentReference.Text = "Online Reference"
        Me.mnuComponentReference.ToolTipText = "View the online component reference for Grasshopper and lots of plugins."
        '
        'ToolStripSeparator9
        '
        Me.ToolStripSeparator9.Name = "ToolStripSeparator9"
        Me.ToolStripSeparator9.Size = New System.Drawing.Size(380, 6)
        '
        'mnuExportHelp
        '
        Me.mnuExportHelp.Name = "mnuExportHelp"
        Me.mnuExportHelp.Size = New System.Drawing.Size(383, 44)
        Me.mnuExportHelp.Text = "Export Help…"
        Me.mnuExportHelp.ToolTipText = "Collect all help topics and create a local off-line help repository"
        '
        'mnuDownloadSDKDocs
        '
        Me.mnuDownloadSDKDocs.Name = "mnuDownloadSDKDocs"
        Me.mnuDownloadSDKDocs.Size = New System.Drawing.Size(383, 44)
        Me.mnuDownloadSDKDocs.Text = "Download SDK Help…"
        Me.mnuDownloadSDKDocs.ToolTipText = "Download the Grasshopper SDK documentation"
        '
        'ToolStripSeparator28
        '
        Me.ToolStripSeparator28.Name = "ToolStripSeparator28"
        Me.ToolStripSeparator28.Size = New System.Drawing.Size(380, 6)
        '
        'mnuVersionHistory
        '
        Me.mnuVersionHistory.Image = My.Resources.Res_MainMenu.VersionHistory_20x20
        Me.mnuVersionHistory.Name = "mnuVersionHistory"
        Me.mnuVersionHistory.Size = New System.Drawing.Size(383, 44)
        Me.mnuVersionHistory.Text = "Version History"
        Me.mnuVersionHistory.ToolTipText = "View the online version history records"
        Me.mnuVersionHistory.Visible = False
        '
        'mnuAbout
        '
        Me.mnuAbout.Image = My.Resources.Res_MainMenu.About_20x20
        Me.mnuAbout.Name = "mnuAbout"
        Me.mnuAbout.Size = New System.Drawing.Size(383, 44)
        Me.mnuAbout.Text = "About…"
        '
        'mnuDocuments
        '
        Me.mnuDocuments.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right
        Me.mnuDocuments.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.mnuDocuments.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None
        Me.mnuDocuments.Name = "mnuDocuments"
        Me.mnuDocuments.Size = New System.Drawing.Size(186, 38)
        Me.mnuDocuments.Text = "<documents>"
        Me.mnuDocuments.ToolTipText = "Access to all loaded Grasshopper document"
        '
        'sepFps
        '
        Me.sepFps.Name = "sepFps"
        Me.sepFps.Size = New System.Drawing.Size(196, 6)
        '
        'ToolStripSeparator33
        '
        Me.ToolStripSeparator33.Name = "ToolStripSeparator33"
        Me.ToolStripSeparator33.Size = New System.Drawing.Size(196, 6)
        '
        'mnuPreviewBoundary
        '
        Me.mnuPreviewBoundary.Image = My.Resources.Res_CanvasToolbar.Preview_Boundary_24x24
        Me.mnuPreviewBoundary.Name = "mnuPreviewBoundary"
        Me.mnuPreviewBoundary.ShortcutKeys = System.Windows.Forms.Keys.F1
        Me.mnuPreviewBoundary.Size = New System.Drawing.Size(457, 44)
        Me.mnuPreviewBoundary.Text = "Preview Boundary"
        Me.mnuPreviewBoundary.ToolTipText = "Draw a new preview boundary"
        '
        'GH_DocumentEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(12.0!, 25.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(2744, 2044)
        Me.Controls.Add(Me.Panel1)
        Me.Controls.Add(Me.StatusBar)
        Me.Controls.Add(Me.CanvasSplitter)
        Me.Controls.Add(Me.Ribbon)
        Me.Controls.Add(Me.MainMenu)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.MainMenuStrip = Me.MainMenu
        Me.Margin = New System.Windows.Forms.Padding(12)
        Me.Name = "GH_DocumentEditor"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Grasshopper - unnamed*"
        Me.StatusBar.ResumeLayout(False)
        Me.StatusBar.PerformLayout()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.CanvasToolbar.ResumeLayout(False)
        Me.CanvasToolbar.PerformLayout()
        Me.MainMenu.ResumeLayout(False)
        Me.MainMenu.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
End Namespace
